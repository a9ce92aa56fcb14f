using System.Diagnostics;
using System.IO;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// Registry entries the provisioning of the local machine applies from a .reg file.
    /// </summary>
    public static partial class ApplicationFileOperation
    {
        /// <summary>
        /// Imports the .reg file with reg.exe after putting the SQL admin's name and password in
        /// place of %SQLADMIN% and %SQLADMINKEY%.
        /// </summary>
        public static void ApplyRegistryEntriesNVDB(string registryFile, string sqlAdmin, string sqlAdminKey)
        {
            if (!File.Exists(registryFile))
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ApplicationFileOperation", "ApplyRegistryEntries", "Registry file not found: " + registryFile);
                return;
            }
            string entries = File.ReadAllText(registryFile).Replace("%SQLADMIN%", sqlAdmin ?? "").Replace("%SQLADMINKEY%", sqlAdminKey ?? "");
            string appliedFile = Path.Combine(Path.GetTempPath(), Path.GetFileName(registryFile));
            File.WriteAllText(appliedFile, entries);
            try
            {
                using (Process reg = Process.Start(new ProcessStartInfo("reg.exe", "import \"" + appliedFile + "\"") { CreateNoWindow = true, UseShellExecute = false }))
                {
                    reg.WaitForExit();
                }
            }
            finally
            {
                File.Delete(appliedFile);
            }
        }

        /// <summary>The same import with the configured SQL login (ExecuteSql.NVAdmin).</summary>
        public static void ApplyRegistryEntriesNV(string registryFile, string sqlUser, string sqlPassword)
        {
            ApplyRegistryEntriesNVDB(registryFile, sqlUser, sqlPassword);
        }
    }
}
