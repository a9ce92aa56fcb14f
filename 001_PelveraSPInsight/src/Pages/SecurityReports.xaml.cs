using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for SecurityReports.xaml: the Security Reports of the new-report page.
    /// </summary>
    public partial class SecurityReports : ReportCategoryPage
    {
        /// <summary>
        /// The report titles as the report dictionary and the report search name them.
        /// </summary>
        internal static readonly string[] ReportTitles = new string[] { "Authentication Providers", "Deleted Users in AD", "Disabled Users in AD", "Effective Permissions of Lists", "Effective Permissions of List Items", "Effective Permissions of Users", "Lists with Empty Permission", "List Items with Empty Permission", "Sites with Empty Permission", "Inheritance Broken but no changes to Permission", "Limited Access Permissions", "List Folders Security", "List Item Security", "List Permissions", "Site Collection Administrators", "Site Group Settings", "Site Permission Levels", "Site Permissions", "Site Security", "Lists with Unique Permissions", "List Items with Unique Permissions", "Sites with Unique Permissions", "Inaccessible Objects" };

        public SecurityReports(NewReport report, ConnectAgent connectAgent, TaskSettings taskSettings)
            : base(report, connectAgent, taskSettings, ReportType.Security)
        {
            InitializeComponent();
            BindReportList(reportListBox, ReportTitles);
        }
    }
}
