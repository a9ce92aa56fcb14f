// Stands in for the maker's Pelvera.Office.Application.Logging (the error log of the Office-side programs).
// It is the same error log as Pelvera.Windows.Application.Logging under other names: its writer
// is that writer, and the entries go to the Logging library's FileLogWriter.
using System.Collections.Generic;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.Office.Application.Logging
{
    public partial interface IErrorLogWriter : Pelvera.Windows.Application.Logging.IErrorLogWriter
    {
        /// <summary>Writes one entry: the module, the method, then each message.</summary>
        void LogError(string moduleName, string methodName, params object[] messages);
    }

    public partial class ErrorLogWriter : Pelvera.Windows.Application.Logging.ErrorLogWriter, IErrorLogWriter
    {
        public ErrorLogWriter(LogFileType logFileType)
            : base(logFileType)
        {
        }

        public void LogError(string moduleName, string methodName, params object[] messages)
        {
            WriteToLog(moduleName, methodName, messages);
        }
    }

    public static partial class ErrorLog
    {
        private static readonly object syncRoot = new object();
        private static IErrorLogWriter activeErrorLogWriter;

        /// <summary>The writer made by InitializeErrorLog; Nothing until then.</summary>
        public static IErrorLogWriter ActiveErrorLogWriter
        {
            get
            {
                lock (syncRoot)
                {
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

        /// <summary>Opens the error log of the named product in the folder, with the given header lines.</summary>
        public static IErrorLogWriter InitializeErrorLog(string errorLogPath, string productName, IDictionary<string, string> headers)
        {
            ErrorLogWriter writer = new ErrorLogWriter(LogFileType.Txt);
            writer.ProductName = productName;
            if (headers != null)
            {
                string version;
                if (headers.TryGetValue("Version", out version))
                {
                    writer.ProductVersion = version;
                }
                writer.LogHeaders = new System.Collections.ArrayList();
                foreach (KeyValuePair<string, string> header in headers)
                {
                    writer.LogHeaders.Add(new LogHeader(header.Key, header.Value));
                }
            }
            writer.ErrorLogPath = errorLogPath;

            IErrorLogWriter previous;
            lock (syncRoot)
            {
                previous = activeErrorLogWriter;
                activeErrorLogWriter = writer;
            }
            if (previous != null)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.CloseErrorLogWriter(previous);
            }
            return writer;
        }
    }
}
