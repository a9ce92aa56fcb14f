using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// The names the task board uses for the report page's parts when it reopens a running
    /// task's report: the category list, the frame, the connection and site, and the category pages.
    /// </summary>
    public partial class NewReport
    {
        internal ListBox tbReports { get { return reportList; } }
        internal Frame FrmReports { get { return contextFrame; } }
        internal FrameworkElement grdReportOptions { get { return searchResultsContent; } }
        internal ConnectAgent SelectedWeb { get { return mainpage; } }
        internal TaskSettings SPDocLibItem { get { return _quickLaunch; } }
        internal AuditReports objAuditReports { get { return auditReports; } set { auditReports = value; } }
        internal SecurityReports objSecurityReports { get { return securityReports; } set { securityReports = value; } }
        internal PolicyReports objPolicyReports { get { return policyReports; } set { policyReports = value; } }
        internal UsageReports objUsageReports { get { return permissionReports; } set { permissionReports = value; } }
        internal ConfigurationReports objConfigurationReports { get { return configurationReports; } set { configurationReports = value; } }
        internal InventoryPage objFarmInventoryReports { get { return inventoryReports; } set { inventoryReports = value; } }
        internal MigrationPlanning objMigrationPlanningReports { get { return migrationPlanning; } set { migrationPlanning = value; } }
    }
}
