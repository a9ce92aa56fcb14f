using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using Xunit;
using PlatformSupport = SPInsightPlatformSupport.SPInsightPlatformSupport;

namespace SPInsight.Tests.Part009
{
    /// <summary>The launcher's choice of installer. WinForms under Mono needs a display (xvfb-run).</summary>
    public class PlatformSupportTests
    {
        /// <summary>The lines of the launcher's log, opened as the launcher opens it on load.</summary>
        private static string[] LogLines()
        {
            typeof(PlatformSupport).GetMethod("InitializeLoggingService", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, null);
            Assembly logging = typeof(PlatformSupport).GetField("_product", BindingFlags.Static | BindingFlags.NonPublic).FieldType.Assembly;
            object writer = logging.GetType("Logging.LogManager").GetProperty("ActiveLogWriter").GetValue(null);
            string logFile = (string)writer.GetType().GetProperty("LogFilePath").GetValue(writer);
            List<string> lines = new List<string>();
            using (StreamReader reader = new StreamReader(new FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
            {
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    lines.Add(line);
                }
            }
            return lines.ToArray();
        }

        [Theory]
        [InlineData(0, "Dockit SharePoint Manager Service[2007].msi")]
        [InlineData(1, "Dockit SharePoint Manager Service[2010].msi")]
        [InlineData(2, "Dockit SharePoint Manager Service[2013].msi")]
        [InlineData(3, "Dockit SharePoint Manager Service[2016].msi")]
        public void ExecuteCommandStartsTheInstallerOfTheVersionFromTheExeFolder(int versionCode, string installer)
        {
            string exeFolder = Path.GetDirectoryName(new Uri(typeof(PlatformSupport).Assembly.CodeBase).LocalPath).Replace('/', '\\').TrimStart('\\');
            LogLines();
            using (PlatformSupport form = new PlatformSupport())
            {
                form.ExecuteCommand(versionCode);
            }

            string[] lines = LogLines();
            int start = Array.FindLastIndex(lines, line => line.EndsWith("\tprocess going to start"));
            Assert.Contains("/i \"" + exeFolder + "\\" + installer + "\"", lines[start]);
            // No installer is beside the test's exe, so starting it fails and the launcher says so.
            Assert.Contains("\tprocess stopped due to \t", lines[start + 1]);
        }
    }
}
