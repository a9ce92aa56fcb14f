/*
 * Holds a report name in a string field that starts empty rather than null.
 */
using Pelvera.SPInsight;

namespace Pelvera.SPInsight.Pages
{
    public class NoCurrentlyRunningTask
    {
        string _taskName = "";
        public string ReportName
        {
            get { return _taskName; }
            set { _taskName = value; }
        }
    }

}
