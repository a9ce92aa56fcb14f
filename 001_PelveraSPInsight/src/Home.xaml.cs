using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using Pelvera.SPInsight.Core;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// The SPInsight shell: the main window that App creates at start-up and that the pages,
    /// the hub and the shared resources (Resources/Generic) reach through
    /// Application.Current.MainWindow. It holds the breadcrumbs, the notification collections,
    /// the side menu and the state the pages share.
    /// </summary>
    public partial class Home : MainWindow
    {
        /// <summary>Top-level pages: only one of their breadcrumbs stays at a time.</summary>
        private static readonly string[] TopLevelPages = { "Home", "Live Comparison", "Dashboard", "Settings", "Connect", "SQL Settings", "SharePoint Settings", "Select Site", "Context", "Connect Sites/Lists", "Notification Center", "About", "Help" };

        public Home()
        {
            BackControl = new BrowseBackControl();
            SignOutVisible = new SignOut();
            RefreshVisibility = new RefreshActionForDashBoard();
            LoginUserName = new LoginUser();
            InitializeComponent();
            taskHost.Content = windowRootGrid;
            // MainWindow's Window_Loaded, wired first, checks the stored SQL settings
            // (CheckSqlSettings sets _isConfigurationCompleted); the start page comes after it.
            Loaded += (sender, e) => ShowStartPage();
        }

        /// <summary>Puts the start page in the main frame (Home.Pages.cs).</summary>
        partial void ShowStartPage();

        #region Shared state

        public ObservableCollection<BreadcrumbModel> breadCrumbList { get; set; } = new ObservableCollection<BreadcrumbModel>();

        public ObservableCollection<NotificationStatusPane> NotifyPane { get; set; } = new ObservableCollection<NotificationStatusPane>();

        public ObservableCollection<NotificationStatus> Notifier { get; set; } = new ObservableCollection<NotificationStatus>();

        public ObservableCollection<NotificationStatus> NotifyCenterCount { get; set; } = new ObservableCollection<NotificationStatus>();

        public ObservableCollection<NotificationCenter> NotificationCenter { get; set; } = new ObservableCollection<NotificationCenter>();

        /// <summary>The side menu; HomeMain sets it as menu, the notification handlers read it as Menu.</summary>
        internal MetroMenu menu;

        public MetroMenu Menu
        {
            get { return menu; }
            set { menu = value; }
        }

        public BrowseBackControl BackControl { get; set; }

        public SignOut SignOutVisible { get; set; }

        public RefreshActionForDashBoard RefreshVisibility { get; set; }

        public LoginUser LoginUserName { get; set; }

        /// <summary>The provisioned agents the pages share.</summary>
        public HomeViewModel HomeViewModel { get; set; } = new HomeViewModel();

        /// <summary>The agent chosen for re-provisioning from the agent list.</summary>
        public AgentViewModel ReprovisionAgent { get; set; }

        /// <summary>The notification whose report the notification center opened last.</summary>
        public Core.Models.DataModels.NotificationCenter CurrentTask { get; set; }

        /// <summary>The main frame, under the name the dialogs use.</summary>
        public System.Windows.Controls.Frame frame
        {
            get { return mainFrame; }
        }

        public bool isNotifyCenterEnabled { get; set; }

        public bool isConnecting { get; set; }

        public bool IsDashboardSiteCollectionRefreshNeeded { get; set; }

        public bool IsDashboardSiteSummaryRefreshNeeded { get; set; }

        public bool IsDashboardPageHitsRefreshNeeded { get; set; }

        public bool IsDashboardUserVisitsRefreshNeeded { get; set; }

        public bool IsFirstTimeSiteCollectionLoad { get; set; }

        public bool IsFirstTimeSiteSummaryLoad { get; set; }

        public bool IsFirstTimePageHitsLoad { get; set; }

        #endregion

        #region Breadcrumbs and navigation

        /// <summary>Adds a breadcrumb for the page unless one with that title is there.</summary>
        public void AddBreadcrumb(string title, string name, string url = null)
        {
            if (breadCrumbList.Any(m => m.Title == title))
            {
                return;
            }
            breadCrumbList.Add(new BreadcrumbModel { Title = title, Name = name, Tag = "Visible", URL = url ?? string.Empty });
        }

        /// <summary>Removes the breadcrumbs of every other top-level page.</summary>
        public void RemoveBreadcrumb(string pageTitle)
        {
            foreach (string title in TopLevelPages)
            {
                if (title != pageTitle)
                {
                    BreadcrumbModel model = breadCrumbList.FirstOrDefault(m => m.Title == title);
                    if (model != null)
                    {
                        breadCrumbList.Remove(model);
                    }
                }
            }
        }

        /// <summary>Empties the main frame's back history, so the current page becomes the first.</summary>
        public void ClearHistory()
        {
            while (mainFrame.CanGoBack)
            {
                mainFrame.RemoveBackEntry();
            }
        }

        private void browseBackBtn_Click(object sender, RoutedEventArgs e)
        {
            if (mainFrame.CanGoBack)
            {
                mainFrame.GoBack();
            }
        }

        #endregion
    }
}
