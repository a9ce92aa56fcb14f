using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for InventoryPage.xaml: the Inventory Reports of the new-report page.
    /// </summary>
    public partial class InventoryPage : ReportCategoryPage
    {
        /// <summary>
        /// The report titles as the report dictionary and the report search name them.
        /// </summary>
        internal static readonly string[] ReportTitles = new string[] { "List Inventory", "List Item Inventory", "Site Collection Inventory", "Site Inventory" };

        public InventoryPage(NewReport report, ConnectAgent connectAgent, TaskSettings taskSettings)
            : base(report, connectAgent, taskSettings, ReportType.Inventory)
        {
            InitializeComponent();
            BindReportList(reportListBox, ReportTitles);
        }
    }
}
