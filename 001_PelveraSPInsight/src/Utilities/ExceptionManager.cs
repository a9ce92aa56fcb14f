using System;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// Writes the failures of provisioning to the error log.
    /// </summary>
    public partial class ExceptionManager
    {
        /// <summary>
        /// Logs a failure given by its code (for example "DATA_MISSING") for the named operation.
        /// </summary>
        public static void WriteToExceptionLog(string message, string source)
        {
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ExceptionManager", source, message);
        }

        /// <summary>
        /// Logs an exception raised by the named operation.
        /// </summary>
        public static void WriteToExceptionLog(Exception ex, string source)
        {
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ExceptionManager", source, ex.Message, ex.StackTrace);
        }
    }
}
