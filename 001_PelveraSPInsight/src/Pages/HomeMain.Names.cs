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
        }

        internal Connect connectPage
        {
            get { return _connect; }
        }

        internal NotificationCenterPage notificationCenterPage
        {
            get { return _notificationPage; }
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
    }
}
