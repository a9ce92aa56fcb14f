/*
 * Names two log destinations: a text file and the event log.
 */
namespace Pelvera.Enterprise.Services.Logging
{
    enum LogType
    {
        TextFile,
        EventLog
    }
}
