namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// The pages HomeMain holds, under the names the shared resources (Resources/Generic) and
    /// ConnectAgent read them by; each name points at the field HomeMain sets.
    /// </summary>
    public partial class HomeMain
    {
        internal WelcomePage welcomePage
        {
            get { return _welcomePage; }
        }

        internal Settings settingsPage
        {
            get { return _settings; }
            set { _settings = value; }
        }

        internal Connect connectPage
        {
            get { return _connect; }
        }

        internal NotificationCenterPage notificationCenterPage
        {
            get { return _notificationPage; }
            set { _notificationPage = value; }
        }

        internal LiveCompare liveCompare
        {
            get { return _liveCompare; }
            set { _liveCompare = value; }
        }

        /// <summary>The frame the menu's pages open in.</summary>
        internal System.Windows.Controls.Frame compareFrame
        {
            get { return HomeFrame; }
        }

        /// <summary>The menu border whose width folds and unfolds.</summary>
        internal System.Windows.Controls.Border StackBox
        {
            get { return menuContent; }
        }

        /// <summary>The menu list, under the names the hub and the notification center select it by.</summary>
        internal System.Windows.Controls.ListBox cmbSPMenu
        {
            get { return agentListBox; }
        }

        internal System.Windows.Controls.ListBox AdminTabs
        {
            get { return agentListBox; }
        }

        /// <summary>The menu's frame, under the names the pages navigate it by.</summary>
        internal System.Windows.Controls.Frame newframe
        {
            get { return HomeFrame; }
        }

        internal System.Windows.Controls.Frame pageFrame
        {
            get { return HomeFrame; }
        }

        internal System.Windows.Controls.Frame mainFrame
        {
            get { return HomeFrame; }
        }

        /// <summary>The live compare page and its settings, under the names the hub and the pages use.</summary>
        internal LiveCompare taskCompareViewPage
        {
            get { return _liveCompare; }
            set { _liveCompare = value; }
        }

        internal LiveCompare CompareRunner
        {
            get { return _liveCompare; }
        }

        internal LiveCompare LiveCompareTask
        {
            get { return _liveCompare; }
        }

        internal Pelvera.SPInsight.Core.Models.LiveCompareSettings manager
        {
            get { return liveCompareSettings; }
            set { liveCompareSettings = value; }
        }

        /// <summary>The live compare schedule list, while it is open.</summary>
        internal LiveCompareManageScheduleJob ScheduleList { get; set; }

        /// <summary>The connect page, under the names the notification center and the context page use.</summary>
        internal Connect MConnect
        {
            get { return _connect; }
        }

        internal Connect mainagent
        {
            get { return _connect; }
        }

        /// <summary>The welcome page, under the names the settings and the context page use.</summary>
        internal WelcomePage tvSQLsrvdetails
        {
            get { return _welcomePage; }
        }

        /// <summary>The connect page of the site connected now, whose request manager the publish dialog reuses.</summary>
        internal ConnectAgent siteExplorer
        {
            get { return _home == null || _home.contextPage == null ? null : _home.contextPage.mainpage; }
        }

        internal WelcomePage homeSPInsight
        {
            get { return _welcomePage; }
        }

        internal WelcomePage startPge
        {
            get { return _welcomePage; }
        }

        internal WelcomePage _provisionPage
        {
            get { return _welcomePage; }
        }
    }
}
