namespace Pelvera.SPInsight.Core.Models.IO
{
    /// <summary>
    /// File operations of the settings classes, each on the plain file system.
    /// </summary>
    public static class File
    {
        public static bool Exists(string path)
        {
            return System.IO.File.Exists(path);
        }

        public static void Delete(string path)
        {
            System.IO.File.Delete(path);
        }

        public static void DeleteFile(string path)
        {
            System.IO.File.Delete(path);
        }
    }

    /// <summary>
    /// Folder operations of the settings classes, each on the plain file system.
    /// </summary>
    public static class Directory
    {
        public static bool Exists(string path)
        {
            return System.IO.Directory.Exists(path);
        }

        public static System.IO.DirectoryInfo CreateDirectory(string path)
        {
            return System.IO.Directory.CreateDirectory(path);
        }
    }
}
