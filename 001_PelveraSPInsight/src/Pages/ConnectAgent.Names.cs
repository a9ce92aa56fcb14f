using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Pelvera.SharePoint.Remoting;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// The parts of ConnectAgent under the names the other pages, dialogs and the shared resources
    /// (Resources/Generic) read them by; each name points at the field or control ConnectAgent sets.
    /// </summary>
    public partial class ConnectAgent
    {
        #region Controls
        /// <summary>The site URL box.</summary>
        internal AutoCompleteTextBox Url { get { return txtUrl; } }
        internal AutoCompleteTextBox URL { get { return txtUrl; } }
        internal AutoCompleteTextBox SearchUrlBox { get { return txtUrl; } }
        internal AutoCompleteTextBox txtAgentName { get { return txtUrl; } }
        internal AutoCompleteTextBox txtSiteUrl { get { return txtUrl; } }
        internal AutoCompleteTextBox rttbContentDatabase { get { return txtUrl; } }

        /// <summary>The user (profile) box.</summary>
        internal ComboBox UserId { get { return cbProfileList; } }
        internal ComboBox DomainUserName { get { return cbProfileList; } }
        internal ComboBox cmbUserName { get { return cbProfileList; } }

        /// <summary>The password box.</summary>
        internal PasswordBox UserPassword { get { return Password; } }
        internal PasswordBox passwordBox1 { get { return Password; } }

        /// <summary>The authentication mode box.</summary>
        internal ComboBox authenticationMode { get { return SPConnectionForm; } }

        /// <summary>The pop-up this control is shown in.</summary>
        internal Popup agentPopup { get { return popupConnect; } }

        /// <summary>The pop-up the connection was started from: closed while connecting, opened again on failure.</summary>
        internal Popup connectPopup { get { return popupInitilizing; } set { popupInitilizing = value; } }
        #endregion Controls

        #region Connection
        /// <summary>The settings of the connection (source site and agent).</summary>
        internal Core.Models.TaskSettings connectAgent { get { return taskSettings; } }
        internal Core.Models.TaskSettings dbContext { get { return taskSettings; } }
        internal Core.Models.TaskSettings selectedWeb { get { return taskSettings; } }

        /// <summary>The favourite a quick launch connected with.</summary>
        internal Favourites selectedPopup { get { return launchSite; } }

        internal ApplicationMode connectMode { get { return mMode; } set { mMode = value; } }
        internal ApplicationMode appMode { get { return mMode; } set { mMode = value; } }

        internal Guid WebApplicationId { get { return webApplicationGuid; } set { webApplicationGuid = value; } }
        internal Guid WebApplicationUniqueID { get { return webApplicationGuid; } set { webApplicationGuid = value; } }

        internal AgentViewModel selectedAgent { get { return agentModel; } set { agentModel = value; } }
        internal AgentViewModel Agent { get { return agentModel; } set { agentModel = value; } }

        /// <summary>The connected web.</summary>
        internal SPWeb clientContext { get { return web; } }
        internal SPWeb connectedPage { get { return web; } }
        internal SPWeb agentSettingsData { get { return web; } }
        internal SPWeb HttpRequestManager { get { return web; } }
        internal SPWeb sourceWeb { get { return web; } }

        /// <summary>
        /// Whether the user is in the farm's "Farm Administrators" group (set by
        /// ValidateUserForWebApplicationScope); the farm and web application reports need it.
        /// </summary>
        internal bool EnterpriseUsageAnalytics { get { return IsFarmAdministrator; } }

        /// <summary>The title of the connected site.</summary>
        internal string SelectedSiteName { get { return sitecollection_Name; } }

        /// <summary>The user the connection runs as.</summary>
        internal string uname { get { return UserName1; } }
        internal string userName { get { return UserName1; } }
        internal string user { get { return UserName1; } }
        internal string domainUserName { get { return UserName1; } }
        internal string credentialUserName { get { return UserName1; } }
        internal string clearTestAgent { get { return UserName1; } }
        internal string is14Rel { get { return UserName1; } }
        internal string _connection { get { return UserName1; } }

        /// <summary>That user's SharePoint user id.</summary>
        internal long _Usr { get { return userID; } }
        internal long userInCacheActivated { get { return userID; } }
        internal long _tenantManager { get { return userID; } }
        internal long AgentPort { get { return userID; } }
        internal long userId { get { return userID; } }
        #endregion Connection

        #region Actions
        /// <summary>Connects with what the form holds, as the Connect button does.</summary>
        internal void ConnectAgent_Click()
        {
            btConnect_Click(btConnect, new RoutedEventArgs(Button.ClickEvent, btConnect));
        }

        internal void CheckConnection()
        {
            ConnectAgent_Click();
        }

        internal void SaveSettings()
        {
            ConnectAgent_Click();
        }
        #endregion Actions

        #region Constructor for notifications
        /// <summary>
        /// Reconnects, from a notification, a context the user connected before on the Connect
        /// page: the stored profile of the context's user is used, as for a recent connection.
        /// </summary>
        public ConnectAgent(Connect connect, ApplicationMode applicationMode, ContextInfo contextInfo)
        {
            InitializeComponent();
            this.contextInfo = contextInfo;
            mMode = applicationMode;
            taskSettings = Core.Models.TaskSettings.CreateInstance("", "", TaskManagerBase.TasksFolderPath);
            Cts = new System.Threading.CancellationTokenSource();
            ConnectUsingRecentCredential(contextInfo.webUrl, contextInfo.userName, contextInfo.authentication);
        }
        #endregion Constructor for notifications
    }
}
