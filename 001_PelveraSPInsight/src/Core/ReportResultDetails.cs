using System.Windows.Controls;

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
    }
}
