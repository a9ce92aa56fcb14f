using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for NewReport.xaml: the Reports page of the context menu. The category
    /// list opens the category's page (created once) in contextFrame; the search box above it
    /// finds a report by title or column through the report search shown in place of the list.
    /// </summary>
    public partial class NewReport : Page
    {
        internal ConnectAgent mainpage;
        internal TaskSettings _quickLaunch;
        internal AuditReports auditReports;
        internal SecurityReports securityReports;
        internal PolicyReports policyReports;
        internal UsageReports permissionReports;
        internal ConfigurationReports configurationReports;
        internal MigrationPlanning migrationPlanning;
        internal InventoryPage inventoryReports;
        internal reportSearchoption searchOption;

        // The names the notification and breadcrumb code (Resources/Generic) gives the same
        // members: the category list, the frame, the connection, the task, the category pages.
        internal ListBox newNavigation { get { return reportList; } }
        internal Frame newReportFrame { get { return contextFrame; } }
        internal FrameworkElement reportHeader { get { return searchControl; } }
        internal ConnectAgent reportPanel { get { return mainpage; } }
        internal TaskSettings reportContext { get { return _quickLaunch; } }
        internal AuditReports auditReportPage { get { return auditReports; } set { auditReports = value; } }
        internal SecurityReports securityReportPage { get { return securityReports; } set { securityReports = value; } }
        internal PolicyReports policyReportPage { get { return policyReports; } set { policyReports = value; } }
        internal UsageReports usageAnalysisReportPage { get { return permissionReports; } set { permissionReports = value; } }
        internal ConfigurationReports auditReportPage2 { get { return configurationReports; } set { configurationReports = value; } }
        internal InventoryPage inventory { get { return inventoryReports; } set { inventoryReports = value; } }
        internal MigrationPlanning migration { get { return migrationPlanning; } set { migrationPlanning = value; } }
        // ... the names the notification center gives them.
        internal ListBox tabC { get { return reportList; } }
        internal Frame auditScreen { get { return contextFrame; } }
        internal FrameworkElement grdInventory { get { return searchControl; } }
        internal ConnectAgent versioningHelper { get { return mainpage; } }
        internal TaskSettings context { get { return _quickLaunch; } }
        internal AuditReports formsFrame { get { return auditReports; } set { auditReports = value; } }
        internal SecurityReports securityScreenFrame { get { return securityReports; } set { securityReports = value; } }
        internal PolicyReports policyScreenFrame { get { return policyReports; } set { policyReports = value; } }
        internal UsageReports usageScreenFrame { get { return permissionReports; } set { permissionReports = value; } }
        internal ConfigurationReports configurationScreenFrame { get { return configurationReports; } set { configurationReports = value; } }
        internal InventoryPage inventoryScreenFrame { get { return inventoryReports; } set { inventoryReports = value; } }
        internal MigrationPlanning migrationScreenFrame { get { return migrationPlanning; } set { migrationPlanning = value; } }
        // ... the names the schedule list (ManageScheduleJobs) gives them.
        internal ListBox Controlmenu { get { return reportList; } }
        internal Frame navReports { get { return contextFrame; } }
        internal ConnectAgent connectAgent { get { return mainpage; } }
        internal TaskSettings CheckRights { get { return _quickLaunch; } }
        internal AuditReports AuditReports { get { return auditReports; } set { auditReports = value; } }
        internal SecurityReports SecurityReports { get { return securityReports; } set { securityReports = value; } }
        internal PolicyReports PolicyReports { get { return policyReports; } set { policyReports = value; } }
        internal UsageReports UsageReports { get { return permissionReports; } set { permissionReports = value; } }
        internal ConfigurationReports ConfigurationReports { get { return configurationReports; } set { configurationReports = value; } }
        internal MigrationPlanning MigrationPlanning { get { return migrationPlanning; } set { migrationPlanning = value; } }
        // ... and the names the dashboard (ContextDashBoard) gives them.
        internal ListBox tab_Main { get { return reportList; } }
        internal Frame mainFrame { get { return contextFrame; } }
        internal TaskSettings _mainPath { get { return _quickLaunch; } }
        internal UsageReports usageReports { get { return permissionReports; } set { permissionReports = value; } }
        internal bool IsDetailedViewNeeded;

        public NewReport(ConnectAgent agent, TaskSettings taskSettings)
        {
            InitializeComponent();
            mainpage = agent;
            _quickLaunch = taskSettings;
            // The search control wires its handlers to this page's search box and panels.
            searchOption = new reportSearchoption(mainpage, _quickLaunch, this);
            searchResultsContent.Content = searchOption;
        }

        private void reportList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                Page category = null;
                switch (reportList.SelectedIndex)
                {
                    case 0:
                        category = auditReports ?? (auditReports = new AuditReports(this, mainpage, _quickLaunch));
                        break;
                    case 1:
                        category = securityReports ?? (securityReports = new SecurityReports(this, mainpage, _quickLaunch));
                        break;
                    case 2:
                        category = policyReports ?? (policyReports = new PolicyReports(this, mainpage, _quickLaunch));
                        break;
                    case 3:
                        category = permissionReports ?? (permissionReports = new UsageReports(this, mainpage, _quickLaunch));
                        break;
                    case 4:
                        category = configurationReports ?? (configurationReports = new ConfigurationReports(this, mainpage, _quickLaunch));
                        break;
                    case 5:
                        category = migrationPlanning ?? (migrationPlanning = new MigrationPlanning(this, mainpage, _quickLaunch));
                        break;
                    case 6:
                        category = inventoryReports ?? (inventoryReports = new InventoryPage(this, mainpage, _quickLaunch));
                        break;
                }
                if (category != null)
                {
                    contextFrame.Navigate(category);
                    AddBreadcrumb(category.Title);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("NewReport", "reportList_SelectionChanged", ex.Message);
            }
        }

        /// <summary>
        /// Appends the title to the home window's breadcrumb trail unless it is already there; the
        /// previous last entry becomes a visible (clickable) crumb.
        /// </summary>
        internal void AddBreadcrumb(string title)
        {
            Home home = Application.Current.MainWindow as Home;
            if (home == null || string.IsNullOrEmpty(title))
                return;
            BreadcrumbModel last = home.breadCrumbList.LastOrDefault();
            if (last != null && last.Title != title)
                last.Tag = "Visible";
            if (home.breadCrumbList.Where(m => m.Title == title).FirstOrDefault() == null)
                home.breadCrumbList.Add(new BreadcrumbModel() { Title = title, Tag = "Collapsed" });
        }

        /// <summary>
        /// Appends a crumb that names the page it returns to, unless the title is already there.
        /// </summary>
        internal void AddContextbreadcrumb(string title, string name)
        {
            Home home = Application.Current.MainWindow as Home;
            if (home == null || string.IsNullOrEmpty(title))
                return;
            if (home.breadCrumbList.Where(m => m.Title == title).FirstOrDefault() == null)
                home.breadCrumbList.Add(new BreadcrumbModel() { Title = title, Name = name, Tag = "Visible" });
        }
    }
}
