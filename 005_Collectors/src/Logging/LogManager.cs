/*
 * Holds one process-wide log writer: CreateLogWriter throws if a writer already exists, and
 * CloseLogWriter disposes it and throws if there is none.
 */
using System;
using System.Collections.Generic;

namespace Logging
{
    internal sealed class LogManager
    {
        static ILogWriter logWriter;

        public static ILogWriter ActiveLogWriter
        {
            get
            {
                // Null before CreateLogWriter and after CloseLogWriter.
                return logWriter;
            }
        }

        public static void CreateLogWriter(string path, string name, IDictionary<string, string> logHeaders)
        {
            if (logWriter != null)
                throw new ApplicationException("Log writer has been created already");

            logWriter = new FileLogWriter(path, name, logHeaders);
        }

        public static void CloseLogWriter()
        {
            if (logWriter == null)
                throw new ApplicationException("No log writer is available to close");

            logWriter.Dispose();
            logWriter = null;
        }
    }
}
