using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.Pages;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// The pages the shell holds and that the pages, the shared resources and the hub reach
    /// through the main window. Several callers name the same page differently; each extra
    /// name below points at the one page it stands for.
    /// </summary>
    public partial class Home
    {
        /// <summary>The start page shown in the main frame: menu, welcome page and settings.</summary>
        public HomeMain homeMain { get; set; }

        partial void ShowStartPage()
        {
            homeMain = new HomeMain();
            mainFrame.Navigate(homeMain);
        }

        /// <summary>The HomeMain that holds the welcome page (ConnectAgent's name for homeMain).</summary>
        public HomeMain welcomeContainer
        {
            get { return homeMain; }
        }

        /// <summary>The context page of the connected site: its menu, reports and history.</summary>
        public contextPage contextPage { get; set; }

        public contextPage contextpage
        {
            get { return contextPage; }
            set { contextPage = value; }
        }

        /// <summary>The context page shown now (the context page's own name for contextPage).</summary>
        public contextPage activeContextPage
        {
            get { return contextPage; }
            set { contextPage = value; }
        }

        /// <summary>The main frame, under the name the context page reads its history from.</summary>
        public System.Windows.Controls.Frame bls
        {
            get { return mainFrame; }
        }

        /// <summary>The context page of the connected site, whose reports, history and task
        /// parts the task board and the history page open.</summary>
        public contextPage connectAgent { get { return contextPage; } }

        /// <summary>The connect page whose credential pop-up is open.</summary>
        public ConnectAgent activeConnectAgent { get; set; }

        /// <summary>The SQL settings window, while it is open.</summary>
        public SQLSettings WndSettings { get; set; }

        /// <summary>The SQL settings window under the name SqlSettingsView uses.</summary>
        public SQLSettings settingsWindow
        {
            get { return WndSettings; }
            set { WndSettings = value; }
        }
    }
}
