using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for MigrationPlanning.xaml: the migration planning reports of the
    /// new-report page, the inventory reports read for a migration (the report search files them
    /// under this page).
    /// </summary>
    public partial class MigrationPlanning : ReportCategoryPage
    {
        internal static readonly string[] ReportTitles = new string[] { "List Inventory", "List Item Inventory", "Site Collection Inventory", "Site Inventory" };

        public MigrationPlanning(NewReport report, ConnectAgent connectAgent, TaskSettings taskSettings)
            : base(report, connectAgent, taskSettings, ReportType.MigrationPlanning)
        {
            InitializeComponent();
            BindReportList(reportListBox, ReportTitles);
        }
    }
}
