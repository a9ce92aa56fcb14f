using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ConfigurationReports.xaml: the Configuration Reports of the new-report page.
    /// </summary>
    public partial class ConfigurationReports : ReportCategoryPage
    {
        /// <summary>
        /// The report titles as the report dictionary and the report search name them.
        /// </summary>
        internal static readonly string[] ReportTitles = new string[] { "Alternate Access Mappings", "Alternate Access Mappings - External Resource", "Data Retrieval Settings", "List General Settings", "List Templates", "Managed Paths", "Site Collection Workflow Templates", "Site Columns", "Site Content Types", "Site Settings", "Site Templates", "Site Workflows", "Web Application E-Mail Settings", "Web Application General Settings", "Web Parts", "Search Application Managed Properties", "Search Application Crawled Properties", "SEO Properties" };

        public ConfigurationReports(NewReport report, ConnectAgent connectAgent, TaskSettings taskSettings)
            : base(report, connectAgent, taskSettings, ReportType.Configuration)
        {
            InitializeComponent();
            BindReportList(reportListBox, ReportTitles);
        }
    }
}
