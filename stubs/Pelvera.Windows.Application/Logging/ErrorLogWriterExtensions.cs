// Stands in for the maker's logging library (Pelvera.Windows.Application.Logging): the error log
// writer's call form with named task, application-path and message arguments, as the desktop app's
// usage report page calls it.
namespace Pelvera.Windows.Application.Logging
{
    public static partial class ErrorLogWriterExtensions
    {
        public static void WriteToLog(this IErrorLogWriter writer, string taskName, string applicationPath, string errorMessage)
        {
            writer.WriteToLog(taskName, applicationPath, new object[] { errorMessage });
        }
    }
}
