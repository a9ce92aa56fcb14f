namespace Pelvera.SPInsight.Pages
{
    using Pelvera.SPInsight.UserControls;

    /// <summary>
    /// The agent list (SelectAgent) the welcome page shows in homeFrame. The settings pages,
    /// the connect pages and the dialogs reach it under several names; each name below points
    /// at this one page.
    /// </summary>
    public partial class WelcomePage
    {
        /// <summary>The agent list shown in homeFrame.</summary>
        internal SelectAgent homePage;

        /// <summary>
        /// Creates the agent list for this welcome page and shows it in homeFrame.
        /// </summary>
        partial void ShowAgentList()
        {
            homePage = new SelectAgent(this);
            homeFrame.Navigate(homePage);
        }

        internal SelectAgent app { get { return homePage; } }

        internal SelectAgent siteInsight { get { return homePage; } }

        internal SelectAgent SiteAgentBox { get { return homePage; } }

        internal SelectAgent welcomePageData { get { return homePage; } }

        internal SelectAgent agentSettings { get { return homePage; } }

        internal SelectAgent agentSettingsControl { get { return homePage; } }

        internal SelectAgent sitecollectionpath { get { return homePage; } }

        internal SelectAgent welcomeSwitchcontext { get { return homePage; } }

        internal SelectAgent tvSqlDetailsUserControl { get { return homePage; } }

        internal SelectAgent spConnect { get { return homePage; } }
    }
}
