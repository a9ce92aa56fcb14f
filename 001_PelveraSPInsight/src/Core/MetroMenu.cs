using System.Threading.Tasks;
using System.Collections.ObjectModel;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Builds the side menu for one screen. The option string passed to the constructor picks which
    /// set of items is added.
    /// </summary>
    public class MetroMenu
    {
        ObservableCollection<MetroMenuItem> _Menu;
        /// <summary>
        /// This has no setter, so callers always get the one collection created in the constructor.
        /// Because it is observable, bound lists see items as they are added.
        /// </summary>
        public ObservableCollection<MetroMenuItem> Menu
        {
            get { return _Menu; }
        }

        /// <summary>
        /// The option must match a case exactly, including letter case. Any other value, including
        /// null, matches no case and leaves Menu empty rather than throwing.
        /// </summary>
        public MetroMenu(string option)
        {
            // This is created before the switch so that Menu is never null, even for an unknown
            // option.
            _Menu = new ObservableCollection<MetroMenuItem>();
            switch (option)
            {
                case "Settings":
                    SettingsSection();
                    break;
                case "LiveCompareSettings":
                    LiveCompareSettingsSection();
                    break;
                case "Connect":
                    ConnectSection();
                    break;
                case "Context":
                    ContextSection();
                    break;
                case "Home":
                    HomeSection();
                    break;
                case "ContextSettings":
                    ContextSettingsSection();
                    break;
                case "Report":
                    ReportSection();
                    break;
                case "ViewReport":
                    ViewReportSection();
                    break;
                case "History":
                    HistorySection();
                    break;
                case "CommonSettings":
                    CommonSettingsSection();
                    break;
            }
        }
        #region Menu
        /// <summary>
        /// Items keep the order they are added in, so the sequence in each section is the order
        /// bound lists receive them.
        /// </summary>
        private void ContextSection()
        {
            // Most items pass the same geometry as both image and indicator.
            _Menu.Add(new MetroMenuItem("Dashboard", MetroMenuResources.Logo.DashBoard, MetroMenuResources.Logo.DashBoard));
            _Menu.Add(new MetroMenuItem("Audit Settings", MetroMenuResources.Logo.AuditSettings, MetroMenuResources.Logo.AuditSettings));
            _Menu.Add(new MetroMenuItem("Reports", MetroMenuResources.Logo.ReportsNew, MetroMenuResources.Logo.ReportsNew));
            _Menu.Add(new MetroMenuItem("History", MetroMenuResources.Logo.Histories, MetroMenuResources.Logo.Histories));
            _Menu.Add(new MetroMenuItem("Scheduled Reports", MetroMenuResources.Logo.Schedule, MetroMenuResources.Logo.Schedule));
            _Menu.Add(new MetroMenuItem("Task Status", MetroMenuResources.Logo.TaskBoard, MetroMenuResources.Logo.TaskBoard));
        }
        private void ReportSection()
        {
            _Menu.Add(new MetroMenuItem("Audit & Compliance", MetroMenuResources.Logo.Audit, MetroMenuResources.Logo.Audit));
            _Menu.Add(new MetroMenuItem("Security", MetroMenuResources.Logo.Security, MetroMenuResources.Logo.Security));
            _Menu.Add(new MetroMenuItem("Policy", MetroMenuResources.Logo.Policy, MetroMenuResources.Logo.Policy));
            _Menu.Add(new MetroMenuItem("Usage", MetroMenuResources.Logo.Usage, MetroMenuResources.Logo.Usage));
            _Menu.Add(new MetroMenuItem("Configuration", MetroMenuResources.Logo.Configuration, MetroMenuResources.Logo.Configuration));
            _Menu.Add(new MetroMenuItem("Inventory Reports", MetroMenuResources.Logo.Inventory, MetroMenuResources.Logo.Inventory));
        }
        private void ViewReportSection()
        {
            _Menu.Add(new MetroMenuItem("Report Settings", MetroMenuResources.Logo.ReportSettings, MetroMenuResources.Logo.ReportSettings));
            _Menu.Add(new MetroMenuItem("View Report", MetroMenuResources.Logo.ViewReports, MetroMenuResources.Logo.ViewReports));
        }
        private void HistorySection()
        {
            _Menu.Add(new MetroMenuItem("Report Details", MetroMenuResources.Logo.ReportSettings, MetroMenuResources.Logo.ReportSettings));
            _Menu.Add(new MetroMenuItem("View Result", MetroMenuResources.Logo.ViewReports, MetroMenuResources.Logo.ViewReports));
        }
        private void HomeSection()
        {
            // The Home items store the plain string "Collapsed" in MenuItem. It is separate from
            // the MenuVisibility property, which keeps its own Collapsed default here.
            _Menu.Add(new MetroMenuItem("App Profile", MetroMenuResources.Logo.HomeNew, MetroMenuResources.Logo.HomeNew, "Collapsed"));
            _Menu.Add(new MetroMenuItem("Settings", MetroMenuResources.Logo.Agent, MetroMenuResources.Logo.Agent, "Collapsed"));
            // This is the only item built with the six-argument constructor. It starts visible
            // with a TaskCount of 0 that can later be changed to notify bindings.
            _Menu.Add(new MetroMenuItem("Notification Center", MetroMenuResources.Logo.NotificationPanel, MetroMenuResources.Logo.NotificationPanel,"Collapsed", System.Windows.Visibility.Visible, 0));
            _Menu.Add(new MetroMenuItem("About", MetroMenuResources.Logo.AboutInfo,MetroMenuResources.Logo.AboutInfo,"Collapsed"));
            _Menu.Add(new MetroMenuItem("Help", MetroMenuResources.Logo.Help, MetroMenuResources.Logo.Help,"Collapsed"));
        }
        private void SettingsSection()
        {
            _Menu.Add(new MetroMenuItem("Profile Manager", MetroMenuResources.Logo.ProfileSettings, MetroMenuResources.Logo.ProfileSettings));
            // This item uses a different geometry for its indicator than for its image.
            _Menu.Add(new MetroMenuItem("Email Server", MetroMenuResources.Logo.Settings, MetroMenuResources.Logo.Star));
        }
        private void CommonSettingsSection()
        {
            _Menu.Add(new MetroMenuItem("SharePoint Server Settings", MetroMenuResources.Logo.FarmSettings, MetroMenuResources.Logo.FarmSettings));
            _Menu.Add(new MetroMenuItem("IIS Settings", MetroMenuResources.Logo.IISSettings, MetroMenuResources.Logo.IISSettings));
            _Menu.Add(new MetroMenuItem("AD Settings", MetroMenuResources.Logo.ADSettings, MetroMenuResources.Logo.ADSettings));
        }
        private void ContextSettingsSection()
        {
            // The ContextSection menu also has an "Audit Settings" entry with the same images.
            _Menu.Add(new MetroMenuItem("Audit Settings", MetroMenuResources.Logo.AuditSettings, MetroMenuResources.Logo.AuditSettings));
        }
        private void ConnectSection()
        {
            _Menu.Add(new MetroMenuItem("Select Agent", MetroMenuResources.Logo.Domain, MetroMenuResources.Logo.Domain));
            _Menu.Add(new MetroMenuItem("Select Web Application", MetroMenuResources.Logo.WebApplication, MetroMenuResources.Logo.WebApplication));
            _Menu.Add(new MetroMenuItem("Select Site", MetroMenuResources.Logo.SharePointSite, MetroMenuResources.Logo.SharePointSite));
            _Menu.Add(new MetroMenuItem("Context", MetroMenuResources.Logo.Connect, MetroMenuResources.Logo.Connect));
        }

        private void LiveCompareSettingsSection()
        {
            _Menu.Add(new MetroMenuItem("Connect Sites/Lists", MetroMenuResources.Logo.Connect, MetroMenuResources.Logo.Connect));
            _Menu.Add(new MetroMenuItem("Compare Settings", MetroMenuResources.Logo.InventorySettings, MetroMenuResources.Logo.InventorySettings));
            _Menu.Add(new MetroMenuItem("Task Settings", MetroMenuResources.Logo.CompareSettings, MetroMenuResources.Logo.CompareSettings));
        }

        #endregion
    }
}
