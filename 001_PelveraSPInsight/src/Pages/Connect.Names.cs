using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Pelvera.SPInsight.UserControls;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// The parts of the Connect page under the names the shared resources (Resources/Generic), the
    /// notification centre, the context page, the settings pages, SelectAgent and
    /// SelectWebApplication read them by; each name points at the field or control the page sets.
    /// </summary>
    public partial class Connect
    {
        /// <summary>The pop-up the connect form (ConnectAgent) opens in on Reconnect / Switch User.</summary>
        internal Popup userAccount = new Popup();

        /// <summary>The connect form of the "Context" step.</summary>
        internal ConnectAgent connectAgent
        {
            get { return ucConnectAgent; }
            set { ucConnectAgent = value; }
        }
        internal ConnectAgent connectScreen
        {
            get { return ucConnectAgent; }
            set { ucConnectAgent = value; }
        }
        internal ConnectAgent conn { get { return ucConnectAgent; } }

        /// <summary>False once the chosen agent reports a state that does not allow going on to its context.</summary>
        internal bool IsGoToContext = true;

        /// <summary>The site collections of the chosen web application.</summary>
        internal SelectSiteCollection siteCollectionSelector
        {
            get { return SiteCollectionInfo; }
        }

        /// <summary>The agent list (the "Select Agent" step).</summary>
        internal SelectAgent connectedAgents { get { return ucSelectAgent; } }
        internal SelectAgent agent { get { return ucSelectAgent; } }
        internal SelectAgent agentSettings { get { return ucSelectAgent; } }
        internal SelectAgent settings { get { return ucSelectAgent; } }
        internal SelectAgent transparentPage { get { return ucSelectAgent; } }
        internal SelectAgent selectSiteCollection { get { return ucSelectAgent; } }

        /// <summary>The frame the steps open in.</summary>
        internal Frame transparentFrame { get { return ConnectFrame; } }
        internal Frame connectFrame { get { return ConnectFrame; } }
        internal Frame agentPage { get { return ConnectFrame; } }

        /// <summary>The step list (Select Agent, Select Web Application, Select Site, Context).</summary>
        internal ListBox Pages { get { return ConnectList; } }
        internal ListBox AgentTab { get { return ConnectList; } }

        /// <summary>Whether the product's database is set up: the agent list needs its SQL settings
        /// (the same test the main window makes at start).</summary>
        internal DatabaseInstallStatus FIinstallStatus { get { return new DatabaseInstallStatus(); } }
    }

    internal class DatabaseInstallStatus
    {
        internal bool CacheAgentDBinstalled
        {
            get
            {
                Core.Models.ConfigurationSettings._filePath = Core.TaskManagerBase.ConfigFolderPath;
                return Core.Models.ConfigurationSettings.CreateInstance(false) != null;
            }
        }
    }
}
