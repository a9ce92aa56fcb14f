using System;
using System.Collections.Generic;
using System.IO;
using Logging;
using Xunit;

namespace SPInsight.Tests.LoggingLibrary
{
    public class LogManagerTests
    {
        [Fact]
        public void OpenWritesHeaderAndTabSeparatedEntryAndRefusesSecondOpen()
        {
            string dir = Path.Combine(Path.GetTempPath(), "log012_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            var headers = new Dictionary<string, string> { { "Product", "Agent" }, { "Version", "1.0" } };
            LogManager.Open(dir, "test", headers);
            try
            {
                Assert.Throws<ApplicationException>(() => LogManager.Open(dir, "other", headers));
                LogManager.Writer.WriteEntry("Module", "Method", "first", "second");
                string path = LogManager.Writer.FilePath;
                LogManager.Close();

                string[] lines = File.ReadAllLines(path);
                Assert.Equal("#Product \tAgent", lines[0]);
                Assert.Equal("#Version \t1.0", lines[1]);
                Assert.Equal("", lines[2]);
                string[] fields = lines[3].Split('\t');
                Assert.Equal(new[] { "Module", "Method", "first", "second" }, new[] { fields[2], fields[3], fields[4], fields[5] });
                Assert.True(Guid.TryParse(fields[1], out _));
            }
            finally
            {
                if (LogManager.Writer != null) LogManager.Close();
            }
        }
    }
}
