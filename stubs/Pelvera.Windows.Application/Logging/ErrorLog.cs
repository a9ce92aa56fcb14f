// Stands in for the maker's Pelvera.Windows.Application.Logging.ErrorLog (the product's one active error log).
// C# files reach the bare ActiveErrorLogWriter through "using static Pelvera.Windows.Application.Logging.ErrorLog;".
using System;

namespace Pelvera.Windows.Application.Logging
{
    public static partial class ErrorLog
    {
        private static readonly object syncRoot = new object();
        private static IErrorLogWriter activeErrorLogWriter;

        /// <summary>
        /// The writer every part logs through. Until a writer is created, a writer on the
        /// default log folder is made on first use, so early entries are kept too.
        /// </summary>
        public static IErrorLogWriter ActiveErrorLogWriter
        {
            get
            {
                lock (syncRoot)
                {
                    if (activeErrorLogWriter == null)
                    {
                        activeErrorLogWriter = new ErrorLogWriter(LogFileType.Txt);
                    }
                    return activeErrorLogWriter;
                }
            }
            set
            {
                lock (syncRoot)
                {
                    activeErrorLogWriter = value;
                }
            }
        }

        /// <summary>Creates a writer and makes it the active one; it opens its file once ErrorLogPath is set (or on first entry).</summary>
        public static IErrorLogWriter CreateErrorLogWriter(LogFileType logFileType)
        {
            IErrorLogWriter writer = new ErrorLogWriter(logFileType);
            ActiveErrorLogWriter = writer;
            return writer;
        }

        /// <summary>Closes the writer's file; when it is the active writer, the next use starts a default one.</summary>
        public static void CloseErrorLogWriter(IErrorLogWriter errorLogWriter)
        {
            if (errorLogWriter == null)
            {
                return;
            }

            IDisposable disposable = errorLogWriter as IDisposable;
            if (disposable != null)
            {
                disposable.Dispose();
            }

            lock (syncRoot)
            {
                if (ReferenceEquals(activeErrorLogWriter, errorLogWriter))
                {
                    activeErrorLogWriter = null;
                }
            }
        }
    }
}
