using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for AuditReports.xaml: the Audit and Compliance of the new-report page.
    /// </summary>
    public partial class AuditReports : ReportCategoryPage
    {
        /// <summary>
        /// The report titles as the report dictionary and the report search name them.
        /// </summary>
        internal static readonly string[] ReportTitles = new string[] { "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Copied Items", "Audit Custom Events", "Audit Deleted Lists", "Audit Deleted Sites", "Audit Group Member Changes", "Audit Item Actions", "Audit Log Trimming", "Audit Page Visits", "Audit Permission Changes", "Audit Permission Level Changes", "Audit Profile Changed", "Audit Renamed Items", "Audit Restored Items", "Audit Search", "Audit Settings Changes", "Audit Visited Items", "Checked Out Documents (Library Only)", "Farm Features", "Last Deleted Items", "Last Modified Items", "Newly Added Items", "Sandboxed Solutions", "Site Collection Features", "Site Features", "Web Application Features", "Web Application User Permissions", "User Visits" };

        public AuditReports(NewReport report, ConnectAgent connectAgent, TaskSettings taskSettings)
            : base(report, connectAgent, taskSettings, ReportType.Compliance)
        {
            InitializeComponent();
            BindReportList(reportListBox, ReportTitles);
        }
    }
}
