/*
 * Four report states, numbered implicitly from 0 to 3 in declared order.
 */
namespace Pelvera.SPInsight.Pages
{
    public enum ReportState
    {
        LastRunReport,
        NewReport,
        StatusReport,
        HistoryOfReport
    }
}
