namespace Pelvera.SPInsight.Pages
{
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
    }
}
