namespace Pelvera.SPInsight.Utilities
{
    using System;
    using System.IO;

    /// <summary>
    /// Folders under the current user's application data folder; a rooted path is taken as it is.
    /// </summary>
    public static class ApplicationDataFolder
    {
        public static string GetPathInApplicationData(string folderPath)
        {
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), folderPath);
        }

        public static bool DoesFolderExistsInApplicationData(string folderPath)
        {
            return Directory.Exists(GetPathInApplicationData(folderPath));
        }

        public static void CreateFolderInApplicationData(string folderPath)
        {
            Directory.CreateDirectory(GetPathInApplicationData(folderPath));
        }
    }
}
