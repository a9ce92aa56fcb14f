/*
 * Holds one process-wide log writer in a static field. Open creates a FileLogWriter and refuses a
 * second while one exists. Close disposes it and clears the field. Writer returns it, or null
 * before Open and after Close.
 */
using System;
using System.Collections.Generic;
using System.Resources;

namespace Logging 
{
    public sealed class 
    LogManager
    {
        public static ILogWriter Writer
        {
            get
            {
                return writer;
            }
        }

        public static 
        void
        Open(
            string directory, 
            string filePrefix, 
            IDictionary<string, string> headerEntries)
        {
            if (
                writer != null)
            {
                throw new ApplicationException(
                    "Log writer has been created already");
            }

            writer = new FileLogWriter(directory, filePrefix, headerEntries);
        }

        public static 
        void 
        Close()
        {
            if (
                writer == null)
            {
                throw new ApplicationException(
                    "No log writer is available to close");
            }

            writer.Dispose();
            writer = null;
        }

        /// <summary>
        /// Null means no log is open, so Open and Close must alternate.
        /// </summary>
        private static ILogWriter writer;
    }
}
