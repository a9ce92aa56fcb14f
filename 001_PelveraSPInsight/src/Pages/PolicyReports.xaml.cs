using System.Windows.Controls;
using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for PolicyReports.xaml: the Policy Reports of the new-report page.
    /// </summary>
    public partial class PolicyReports : ReportCategoryPage
    {
        /// <summary>
        /// The report titles as the report dictionary and the report search name them.
        /// </summary>
        internal static readonly string[] ReportTitles = new string[] { "Regional Settings", "Resource Throttling Settings", "Site Collection Quotas and Locks", "SharePoint Designer Settings - Site Collection Level", "SharePoint Designer Settings - Web Application Level", "Blocked File Types", "Self Service Site Management", "Web Application Use Confirmation and Deletion" };

        /// <summary>
        /// The report list, as the dashboard picks the site collection quotas report from it by position.
        /// </summary>
        internal ListBox cbo_SiteQuotaCriteria { get { return reportListBox; } }

        public PolicyReports(NewReport report, ConnectAgent connectAgent, TaskSettings taskSettings)
            : base(report, connectAgent, taskSettings, ReportType.Policy)
        {
            InitializeComponent();
            BindReportList(reportListBox, ReportTitles);
        }
    }
}
