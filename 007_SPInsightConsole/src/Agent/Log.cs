// Agent.Log and BririVan.Common.LogLevel: the console's logger, defined nowhere in the first commit.
// It is the product's own log file writer (012 Logging.FileLogWriter) under another name.
using System.Collections.Generic;
using BririVan.Common;

namespace BririVan.Common
{
    public enum LogLevel
    {
        Information,
        Exception
    }
}

namespace Agent
{
    public static class Log
    {
        private static Logging.FileLogWriter writer;

        /// <summary>Opens a log file named after the product in the folder; it replaces the one open before.</summary>
        public static void SetLogPath(string path, string name, IDictionary<string, string> logHeaders)
        {
            Logging.FileLogWriter previous = writer;
            writer = new Logging.FileLogWriter(path, name, logHeaders);
            if (previous != null)
            {
                previous.Dispose();
            }
        }

        /// <summary>Writes one entry; nothing is written until SetLogPath has opened the log.</summary>
        public static void WriteLog(LogLevel level, string moduleName, string methodName, params string[] messages)
        {
            Logging.FileLogWriter current = writer;
            if (current != null)
            {
                current.WriteEntry(moduleName, methodName, level.ToString() + "\t" + string.Join("\t", messages));
            }
        }
    }
}
