using System.Windows.Controls;

using Pelvera.SPInsight.Core.Common;

using Pelvera.SPInsight.Pages;

namespace Pelvera.SPInsight.Core
{
    public partial class ReportResultDetails
    {
        /// <summary>
        /// Selects which collected report is shown.
        /// </summary>
        internal ResultType resultType;
        /// <summary>
        /// Starts at zero, the first row of user-activity data.
        /// </summary>
        private int userActivityCurRowIndex = 0;
        private ListView reportResultListView;
        private GridView reportResultGridview;
        private Pelvera.SPInsight.Core.Exporting.XlsxExporter _xlsxExporter;
        private ViewResult view;
        /// <summary>
        /// The job whose rows are shown or exported.
        /// </summary>
        internal int nyeizZ;

        // The names the export, mail and publish windows use for the task, the result type and
        // the licence type.
        internal string taskName { get { return taskPath; } set { taskPath = value; } }
        internal string TaskName { get { return taskPath; } set { taskPath = value; } }
        internal ResultType typeOfResult { get { return resultType; } set { resultType = value; } }
        internal ResultType Type { get { return resultType; } set { resultType = value; } }
        internal EvalTypeEnum agentLicenseType { get { return evalType; } set { evalType = value; } }
        internal EvalTypeEnum agentlicenseType { get { return evalType; } set { evalType = value; } }
        internal EvalTypeEnum AgentLicenseType { get { return evalType; } set { evalType = value; } }
    }
}
