namespace Pelvera.SPInsight.Pages
{
    using System.Threading;
    using System.Windows.Controls;

    /// <summary>
    /// The welcome page that HomeMain shows: the agent list with the web applications and site
    /// collections of the chosen agent, the connect page, and the messages shown while connecting.
    /// </summary>
    public partial class WelcomePage : Page
    {
        /// <summary>The HomeMain page that shows this page.</summary>
        internal Page homeMain;

        /// <summary>Cancels the connection the connect page runs.</summary>
        internal CancellationTokenSource Cts;

        public WelcomePage(Page homeMain)
        {
            InitializeComponent();
            this.homeMain = homeMain;
            ShowAgentList();
        }

        /// <summary>Shows the agent list in homeFrame (WelcomePage.SelectAgent.cs).</summary>
        partial void ShowAgentList();

        /// <summary>The frame that shows the agent list (IISSettingsPage's name for homeFrame).</summary>
        internal Frame HomeMainFrame
        {
            get { return homeFrame; }
        }
    }
}
