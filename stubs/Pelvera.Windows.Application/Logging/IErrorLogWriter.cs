// Stands in for the maker's Pelvera.Windows.Application.Logging.IErrorLogWriter (the product's error log writer).
using System.Collections;

namespace Pelvera.Windows.Application.Logging
{
    /// <summary>
    /// An error log: product details and headers go at the top of each file, entries are written
    /// to a file in ErrorLogPath.
    /// </summary>
    public partial interface IErrorLogWriter
    {
        string ProductName { get; set; }

        string ProductLongName { get; set; }

        string ProductVersion { get; set; }

        string GatewaySignalName { get; set; }

        bool EnableSignaling { get; set; }

        /// <summary>Folder the log file is written in; setting it opens a file there.</summary>
        string ErrorLogPath { get; set; }

        /// <summary>Full path of the file entries currently go to.</summary>
        string ErrorLogFile { get; }

        /// <summary>Extra header lines (LogHeader items) written at the top of the next file.</summary>
        ArrayList LogHeaders { get; set; }

        /// <summary>Writes one entry: the module, the method, then each message (an Exception is written in full).</summary>
        void WriteToLog(string moduleName, string methodName, params object[] messages);
    }
}
