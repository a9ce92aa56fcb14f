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

        public NewReport(ConnectAgent agent, TaskSettings taskSettings)
        {
            InitializeComponent();
            mainpage = agent;
            _quickLaunch = taskSettings;
            // The search control wires its handlers to this page's search box and panels.
            searchOption = new reportSearchoption(mainpage, _quickLaunch, this);
            cqv.Content = searchOption;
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
