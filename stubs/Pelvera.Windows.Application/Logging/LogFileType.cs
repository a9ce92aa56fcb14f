// Stands in for the maker's Pelvera.Windows.Application.Logging.LogFileType (kind of error log the product asks for).
namespace Pelvera.Windows.Application.Logging
{
    /// <summary>
    /// Kind of log file a writer is created for. Every kind is written as text by the Logging library's FileLogWriter.
    /// </summary>
    public enum LogFileType
    {
        Txt = 0,
        Text = 1,
        FixedSizeXml = 2,
        ProductJobLog = 3
    }
}
