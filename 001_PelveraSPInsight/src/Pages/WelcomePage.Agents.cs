namespace Pelvera.SPInsight.Pages
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using Pelvera.SPInsight.Dialogs;
    using Pelvera.SPInsight.UserControls;

    /// <summary>
    /// The pages the welcome page hosts. The callers reach the connect page and the
    /// web-application page under several names; each name below points at the one page it
    /// stands for.
    /// </summary>
    public partial class WelcomePage
    {
        /// <summary>The connect page shown in dataNavigationPageFrame.</summary>
        internal ConnectAgent _dataNavigationPage;

        internal ConnectAgent ConnectAgent { get { return _dataNavigationPage; } set { _dataNavigationPage = value; } }

        internal ConnectAgent connectAgentControl { get { return _dataNavigationPage; } set { _dataNavigationPage = value; } }

        /// <summary>The web applications of the chosen agent, shown in agentPageFrame.</summary>
        internal SelectWebApplication _selectWebApplication;

        internal SelectWebApplication selectWebAppControl { get { return _selectWebApplication; } }

        /// <summary>The site collections of the chosen web application, shown in ExtensionFrame.</summary>
        internal SelectSiteCollection selectSiteCollection;

        /// <summary>The credential dialog the connect page opens.</summary>
        internal ContextLogin credentialDialog;

        /// <summary>The connect page of a favourite farm (the same page as _dataNavigationPage).</summary>
        internal ConnectAgent farmProperty { get { return _dataNavigationPage; } set { _dataNavigationPage = value; } }

        /// <summary>The popup a favourite farm's connect page opens in.</summary>
        internal Popup farmPopup;

        /// <summary>The browsing panel, hidden while a favourite farm is connected.</summary>
        internal UIElement favouriteFarmPanel { get { return browseNavigationPanel; } }

        /// <summary>The frame of the connect page, shown while a favourite farm is connected.</summary>
        internal Frame connectAgentPanel { get { return dataNavigationPageFrame; } }

        internal SelectSiteCollection SelectSiteCollection { get { return selectSiteCollection; } set { selectSiteCollection = value; } }

        /// <summary>The frame of the site collections (ExtensionFrame).</summary>
        internal Frame ContentFrame { get { return ExtensionFrame; } }

        /// <summary>
        /// The agent status area of this page: reprovisioningPanel is shown in place of
        /// agentDetailsPanel while an agent is re-provisioned.
        /// </summary>
        internal WelcomePage agentStatusControl { get { return this; } }

        internal UIElement agentDetailsPanel { get { return MessagePanel; } }

        /// <summary>The connect page's frame, hidden when the agent commands are shown again.</summary>
        internal UIElement grdHomePage { get { return dataNavigationPageFrame; } }

        /// <summary>The agent commands: the agent list with its web applications and site collections.</summary>
        internal UIElement grdAgentCommands { get { return browseNavigationPanel; } }
    }
}
