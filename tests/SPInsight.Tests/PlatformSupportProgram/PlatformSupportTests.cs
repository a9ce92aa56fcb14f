using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using Xunit;
using PlatformSupport = SPInsightPlatformSupport.SPInsightPlatformSupport;

namespace SPInsight.Tests.PlatformSupportProgram
{
    /// <summary>
    /// The launcher starts the installer of the chosen or detected version from beside its exe. It runs
    /// from "/" as the README starts it (MONO_IOMAP=all, from the run settings), where the folder it
    /// cuts from its CodeBase is found. WinForms under Mono needs a display (xvfb-run).
    /// </summary>
    [Collection("Platform support working folder")]
    public class PlatformSupportTests : IDisposable
    {
        private static readonly string[] Versions = { "2007", "2010", "2013", "2016" };
        private readonly string exeFolder = Path.GetDirectoryName(new Uri(typeof(PlatformSupport).Assembly.CodeBase).LocalPath);
        private readonly string marker = Path.Combine(Path.GetTempPath(), "Part009-" + Guid.NewGuid().ToString("N"));
        private readonly string previousDirectory = Environment.CurrentDirectory;

        [DllImport("libc")]
        private static extern int chmod(string path, int mode);

        [DllImport("libc")]
        private static extern int creat(string path, int mode);

        [DllImport("libc")]
        private static extern int close(int fd);

        [DllImport("libc")]
        private static extern int unlink(string path);

        /// <summary>Harmless installers beside the exe: each writes its version to the marker file.</summary>
        public PlatformSupportTests()
        {
            foreach (string version in Versions)
            {
                string installer = Path.Combine(exeFolder, "Dockit SharePoint Manager Service[" + version + "].msi");
                File.WriteAllText(installer, "#!/bin/sh\necho " + version + " > '" + marker + "'\n");
                chmod(installer, Convert.ToInt32("755", 8));
            }
            // The log is opened as the launcher's Load opens it.
            typeof(PlatformSupport).GetMethod("InitializeLoggingService", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, null);
            Environment.CurrentDirectory = "/";
        }

        public void Dispose()
        {
            Environment.CurrentDirectory = previousDirectory;
            foreach (string version in Versions)
            {
                File.Delete(Path.Combine(exeFolder, "Dockit SharePoint Manager Service[" + version + "].msi"));
            }
            File.Delete(marker);
        }

        [Fact]
        public void ChosenVersionStartsItsInstallerBesideTheExe()
        {
            using (PlatformSupport form = new PlatformSupport())
            {
                form.ExecuteCommand(1);
            }

            Assert.Equal("2010", File.ReadAllText(marker).Trim());
        }

        [Fact]
        public void InstalledHiveStartsTheInstallerOfItsVersion()
        {
            // The launcher looks for the hive by its Windows path, a file name in the working folder here.
            string hive = "/C:\\Program Files\\Common Files\\Microsoft Shared\\Web Server Extensions\\15\\ISAPI\\Microsoft.SharePoint.dll";
            close(creat(hive, Convert.ToInt32("644", 8)));
            try
            {
                using (PlatformSupport form = new PlatformSupport())
                {
                    form.SharePointLoad();
                }
            }
            finally
            {
                unlink(hive);
            }

            Assert.Equal("2013", File.ReadAllText(marker).Trim());
        }
    }

    [CollectionDefinition("Platform support working folder", DisableParallelization = true)]
    public class WorkingFolderCollection
    {
    }
}
