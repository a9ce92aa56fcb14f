/*
 * Connects to a SharePoint site: from a URL, a profile and password and an authentication mode, it
 * confirms that a registered agent server answers, connects through HttpRequestManager and fills
 * the shared TaskSettings.SourceSite. The Connect button runs ConnectSite, Connect, ConnectSource
 * and ConnectWeb; quick-launch and recent-credential connections enter ConnectWeb directly, while
 * WelcomePageLoad has its own parallel path. Network work runs on thread-pool tasks, marshalling
 * UI updates through the dispatcher and checking a CancellationTokenSource shared with the owning
 * page between stages. Success opens a contextPage in the main window, checks farm-administrator
 * membership and records favourites and a dashboard job.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.Exceptions;
using Pelvera.SharePoint.Remoting.RequestManagement;
using System.Data;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Windows.Threading;
using Microsoft.SharePoint.Client;
using Pelvera.SPInsight.Properties;
using System.Threading;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Common;
using Pelvera.SPInsight.Core.Communication;
using System.Threading.Tasks;
using System.Data.Entity;
using System.Net;
using System.Windows.Interop;
namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ConnectAgent.xaml
    /// </summary>
    public partial class ConnectAgent : UserControl
    {
        /// <summary>
        /// Site URL for the current connection. It is set from the constructors, txtUrl, a
        /// ContextInfo or a saved favourite. WelcomePageLoad and ValidateUserForWebApplicationScope
        /// trim its trailing slashes and URL-decode it in place. ConnectWeb normalizes only its url
        /// parameter, so SourceSite.URL there receives this field as it was supplied.
        /// </summary>
        public string _url = "";
        #region Fields
        /// <summary>
        /// Request manager for the active connection, rebuilt by each entry path with that path's
        /// credential and authentication mode. ConnectWeb calls Connect on it without creating one,
        /// so a caller must assign it before ConnectWeb runs.
        /// </summary>
        internal HttpRequestManager requestManger;
        /// <summary>
        /// Backing list for cbProfileList. LoadProfiles clears and refills it, so the combo's items
        /// always reflect the profile store at the time of the last refresh.
        /// </summary>
        private ObservableCollection<String> profilecollection = new ObservableCollection<string>();
        /// <summary>
        /// Collect-context settings that Load reads, falling back to creating a new instance when
        /// none can be read.
        /// </summary>
        private Pelvera.SPInsight.Core.Models.CollectContext collectContexts;
        /// <summary>
        /// Shared settings object that the connection paths fill (SourceSite, SourceAgent) and then
        /// hand to contextPage. All constructors except the parameterless one create it.
        /// </summary>
        internal Pelvera.SPInsight.Core.Models.TaskSettings taskSettings;

        /// <summary>
        /// Owning site-collection page, set only by the permission-management constructor. Whenever
        /// it is non-null, cancellation, success and failure also restore or switch that page's
        /// SPLC, MessagePanel and ContentPanel.
        /// </summary>
        private SelectSiteCollection selectSiteCollection = null;
        /// <summary>
        /// Connected web from the last successful Connect call. ConnectSite clears it before a new
        /// attempt. AddProfile and the UI updates read it afterwards, so it must be assigned before
        /// those run.
        /// </summary>
        internal SPWeb web;
        /// <summary>
        /// Numeric SharePoint user id parsed from QueryUserID. AddProfile and the saved favourite
        /// both use it.
        /// </summary>
        internal long userID = 0;
        internal WelcomePage welcome;
        internal Home home;
        internal string UserName1 = "";
        internal string sitecollection_Name = "";
        /// <summary>
        /// Web application id of the site. WelcomePageLoad looks it up by URL; quick launch takes
        /// it from the favourite. It stays Guid.Empty when nothing matches.
        /// </summary>
        internal Guid webApplicationGuid = Guid.Empty;
        /// <summary>
        /// Application mode passed unchanged to each contextPage this control creates.
        /// </summary>
        internal ApplicationMode mMode;
        /// <summary>
        /// Set to true only by ValidateUserForWebApplicationScope when the connected user is found
        /// in the Farm Administrators group. Nothing in this class resets it to false.
        /// </summary>
        internal bool IsFarmAdministrator;
        /// <summary>
        /// Saved connection data (URL, user name, authentication index, agent) used to prefill the
        /// form and to drive WelcomePageLoad.
        /// </summary>
        internal ContextInfo contextInfo;
        /// <summary>
        /// Agent whose colour and name are stored with a new favourite. ConnectWeb fills it from
        /// whichever agent selector is available.
        /// </summary>
        internal AgentViewModel agentModel;
        internal int authentication;
        /// <summary>
        /// Favourite used by ConnectUsingQuickLaunch. When no welcome page exists,
        /// ValidateUserForWebApplicationScope takes the agent name from it to find the central
        /// admin URL.
        /// </summary>
        internal Favourites launchSite;
        /// <summary>
        /// Popup that ConnectSite closes before connecting and that ConnectWeb reopens on failure
        /// so the user can try again.
        /// </summary>
        internal Popup popupInitilizing;
        internal Popup popupConnect = new Popup();
        /// <summary>
        /// Cancellation source shared with the welcome or site-collection page, which keeps the
        /// same instance so it can cancel. The code does not pass a token into calls. Instead it
        /// reads IsCancellationRequested between stages and, when set, restores the owning page's
        /// panels and stops.
        /// </summary>
        internal System.Threading.CancellationTokenSource Cts;
        #endregion Fields

        /// <summary>
        /// Builds only the visual tree. taskSettings stays null here, and the connection methods
        /// write to taskSettings.SourceSite, so they rely on one of the other constructors.
        /// </summary>
        public ConnectAgent()
        {
            InitializeComponent();
        }

        #region Constructor for Permission Management
        /// <summary>
        /// Used from the site-collection page. It stores the URL and user, creates empty task
        /// settings in the tasks folder, and defers filling the form to the Loaded event, when the
        /// named controls are ready.
        /// </summary>
        public ConnectAgent(SelectSiteCollection site, string url, string userName)
        {
            selectSiteCollection = site;
            _url = url;
            UserName1 = userName;

            InitializeComponent();
            taskSettings = Core.Models.TaskSettings.CreateInstance("", "", TaskManagerBase.TasksFolderPath);
            this.Loaded += PermissionConnectAgent_Loaded;
            // Index 0 is the first authentication mode. PrerequisiteCheck requires a user name and
            // password for every index except 2.
            SPConnectionForm.SelectedIndex = 0;
            // A fresh cancellation source is shared with the owning page only when one exists, so
            // that page can cancel this control's connection.
            if (selectSiteCollection != null)
            {
                Cts = new System.Threading.CancellationTokenSource();
                selectSiteCollection.Cts = Cts;
            }
        }

        /// <summary>
        /// Prefills the form when a URL was supplied; with no URL it defers to WelcomePageLoad,
        /// which itself does nothing unless a welcome page is set. Any exception is logged, not
        /// rethrown.
        /// </summary>
        void PermissionConnectAgent_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                if (_url != "")
                {
                    txtUrl.Text = _url;
                    this.Resources["SPInsightThemeBrush"] = App.Current.Resources["SPInsightThemeBrush"];
                    // Profiles are loaded before the combo text is set, because LoadProfiles
                    // restores whatever text was present when it started.
                    LoadProfiles();
                    string CurrentUser = Environment.UserDomainName + "\\" + Environment.UserName;
                    if (UserName1 != "")
                    {
                        cbProfileList.Text = UserName1;
                    }
                    if (string.IsNullOrEmpty(UserName))
                    {
                        cbProfileList.Text = CurrentUser;
                    }
                    else
                    {
                        cbProfileList.Text = UserName;
                    }
                    // A saved profile or the current Windows account needs no typed password. The
                    // box shows a placeholder, and its Tag marks it as stored so the Credentials
                    // getter reads the profile store instead of the box text.
                    if (ProfileManagerBase.GetNetworkCredential(cbProfileList.Text) != null || string.Equals(CurrentUser, cbProfileList.Text, StringComparison.InvariantCultureIgnoreCase))
                    {
                        Password.Password = "Stored Credential";
                        Password.Tag = "STORED_PROFILE_PASSWORD";
                    }
                    else
                    {
                        Password.Focus();
                    }

                    // Loads the collect-context configuration before the user can connect.
                    Load();
                }
                else
                {
                    WelcomePageLoad();
                }
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "connectcontext_Loaded", ex.Message); }
        }
        #endregion Constructor for Permission Management

        /// <summary>
        /// Opens with the stored-password placeholder and marker already set, so Credentials reads
        /// the profile store unless the user replaces the password. The cancellation source is
        /// shared with the welcome page when one is given.
        /// </summary>
        public ConnectAgent(ContextInfo context, WelcomePage welcome)
        {
            InitializeComponent();
            contextInfo = context;
            this.welcome = welcome;
            taskSettings = Core.Models.TaskSettings.CreateInstance("", "", TaskManagerBase.TasksFolderPath);
            if (this.welcome != null)
            {
                Cts = new System.Threading.CancellationTokenSource();
                this.welcome.Cts = Cts;
            }
            Password.Password = "Stored Credential";
            Password.Tag = "STORED_PROFILE_PASSWORD";
            Password.Focus();
        }

        /// <summary>
        /// Starts the welcome-page connection straight away from the constructor, using contextInfo
        /// or the first item in the welcome page's switch list.
        /// </summary>
        public ConnectAgent(WelcomePage welcome, ApplicationMode applicationMode, ContextInfo contextInfo)
        {
            InitializeComponent();
            this.contextInfo = contextInfo;
            mMode = applicationMode;
            taskSettings = Core.Models.TaskSettings.CreateInstance("", "", TaskManagerBase.TasksFolderPath);
            this.welcome = welcome;
            if (this.welcome != null)
            {
                Cts = new System.Threading.CancellationTokenSource();
                this.welcome.Cts = Cts;
            }
            WelcomePageLoad();
        }

        /// <summary>
        /// Creates only the task settings; mMode keeps its default value because the argument is
        /// not stored.
        /// </summary>
        public ConnectAgent(ApplicationMode applicationMode)
        {
            InitializeComponent();
            taskSettings = Core.Models.TaskSettings.CreateInstance("", "", TaskManagerBase.TasksFolderPath);
        }

        #region Button Event
        /// <summary>
        /// Each click creates a new cancellation source and hands it to both owner pages, so a
        /// cancel from an earlier attempt does not block this one.
        /// </summary>
        private void btConnect_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Cts = new System.Threading.CancellationTokenSource();
                if (selectSiteCollection != null) { selectSiteCollection.Cts = Cts; }
                if (welcome != null) { welcome.Cts = Cts; }
                if (PrerequisiteCheck())
                {
                    if (Cts.IsCancellationRequested)
                    {
                        if (selectSiteCollection != null)
                        {
                            selectSiteCollection.SPLC.Visibility = Visibility.Collapsed;
                            selectSiteCollection.MessagePanel.Visibility = Visibility.Visible;
                            selectSiteCollection.ContentPanel.Visibility = Visibility.Visible;
                        }

                        return;
                    }
                    // ConnectSite runs the prerequisite check again and, through Connect, starts
                    // an async chain. ConnectSource returns at its first await, so this call comes
                    // back while the connection is still running.
                    ConnectSite();
                    if (welcome != null && welcome.popUpWelcome != null)
                    {
                        welcome.popUpWelcome.IsOpen = false;
                    }

                    // Assumes the main window is Home. The welcome page's split view closes as
                    // soon as the connection has been started.
                    Home h = App.Current.MainWindow as Home;
                    h.welcomeContainer.welcomePage.popUpSplitView.IsOpen = false;
                }
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "btConnect_Click", ex.Message); }
        }
        /// <summary>
        /// Puts the owning page into its connecting state (welcome ConnectingMessagePanel or
        /// site-collection SPLC) and closes any credential dialogs or popups. It then starts
        /// Connect, unless cancellation is already requested or the form fails validation.
        /// </summary>
        internal void ConnectSite()
        {
            try
            {
                if (welcome != null && welcome.popUpWelcome != null)
                {
                    welcome.popUpWelcome.IsOpen = false;
                }
                if (popupInitilizing != null)
                {
                    popupInitilizing.IsOpen = false;
                }
                if (welcome != null)
                {
                    welcome.MessagePanel.Visibility = Visibility.Collapsed;
                    welcome.ConnectingMessagePanel.Visibility = Visibility.Visible;
                    if (welcome.credentialDialog != null) { welcome.credentialDialog.Close(); }
                }
                if (selectSiteCollection != null)
                {
                    selectSiteCollection.ContentPanel.Visibility = Visibility.Collapsed;
                    selectSiteCollection.MessagePanel.Visibility = Visibility.Collapsed;
                    selectSiteCollection.SPLC.Visibility = Visibility.Visible;
                    // A site-collection credential dialog is closed if present. Only when there is
                    // none are the page's popup and switch popup closed.
                    if (selectSiteCollection.credentialDialog != null) { selectSiteCollection.credentialDialog.Close(); }
                    else if (selectSiteCollection.popup != null)
                    {
                        if (selectSiteCollection.popup.IsOpen)
                        {
                            selectSiteCollection.popup.IsOpen = false;
                        }
                        if (selectSiteCollection.SwitchPopUp != null)
                        {
                            selectSiteCollection.SwitchPopUp.IsOpen = false;
                        }
                    }
                }
                // If cancellation is requested, the site-collection page gets its content and
                // message panels back and the loading indicator is hidden, so it does not stay in
                // the connecting state.
                if (Cts.IsCancellationRequested)
                {
                    if (selectSiteCollection != null)
                    {
                        selectSiteCollection.SPLC.Visibility = Visibility.Collapsed;
                        selectSiteCollection.MessagePanel.Visibility = Visibility.Visible;
                        selectSiteCollection.ContentPanel.Visibility = Visibility.Visible;
                    }

                    return;
                }

                if (PrerequisiteCheck())
                {
                    // Clears the previous connection's web before a new one is assigned in
                    // ConnectWeb. The form is hidden while connecting, and the combo text with
                    // leading whitespace removed becomes UserName1.
                    web = null;
                    SPConnectionPanel.Visibility = Visibility.Collapsed;
                    UserName1 = (cbProfileList.Text.TrimStart());
                    Connect();
                }
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "ConnectSite", ex.Message); }
        }
        /// <summary>
        /// Returns false and shows a message when the user name or password is blank or
        /// whitespace-only. Index 2 skips both checks, matching SPConnectOptions_SelectChanged,
        /// which disables the login panel at that index. The stored-password placeholder counts as
        /// non-blank, and any exception yields false.
        /// </summary>
        private bool PrerequisiteCheck()
        {
            try
            {
                if (SPConnectionForm.SelectedIndex != 2)
                {
                    if (cbProfileList.Text.Trim() == "")
                    {
                        lbLoginUser.Visibility = Visibility.Visible;
                        lbLoginUser.Text = "User name is blank or invalid.";
                        return false;
                    }
                    else if (Password.Password.Trim() == "")
                    {
                        lbLoginUser.Visibility = Visibility.Visible;
                        lbLoginUser.Text = "Password is blank or incorrect.";
                        return false;
                    }
                }

                return true;
            }
            catch (Exception) { return false; }
        }
        /// <summary>
        /// A new popup is built for each click, so toggling IsOpen always opens it. StaysOpen =
        /// false closes it when the user clicks elsewhere. The profile manager is sized and shows
        /// its DNS, site-collection and update sections, and it receives this control as a
        /// constructor argument.
        /// </summary>
        private void LoadProfile(object sender, RoutedEventArgs e)
        {
            try
            {
                Popup popup = new Popup();
                System.Windows.Controls.Button btn = sender as System.Windows.Controls.Button;
                ProfileManagerForSettings manager = new ProfileManagerForSettings(popup, this);
                manager.Width = 350;
                manager.Height = 300;
                manager.grid.Height = 150;
                manager.grid.Width = 220;
                manager.Dns_Panel.Width = 340;
                manager.Dns_Panel.Visibility = Visibility.Visible;
                manager.spSiteCollectionPanel.Visibility = Visibility.Visible;
                manager.canUpdateButton.Visibility = Visibility.Visible;
                popup.PlacementTarget = btn;
                popup.Child = manager;
                popup.Focusable = true;
                popup.StaysOpen = false;
                popup.IsOpen = !popup.IsOpen;
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "btLoadProfile_Click", ex.Message); }
        }
        /// <summary>
        /// Returns true when the agent server registered for the URL responds. The URL is matched
        /// against provisioned site collections, either exactly (case-insensitively) or as a
        /// prefix, so a subsite URL also finds its site collection. The first match's farm supplies
        /// the first agent's server and port, which are also written to SourceAgent.
        /// </summary>
        private bool IsAgentExists(string url)
        {
            try
            {
                string connectionString = new DBConnectionString().GetConnectionString();
                string serverName = "", port = "";

                var sharepointContext = new SharePointContext(connectionString);
                var sc = sharepointContext.ProvisionSiteCollections.AsNoTracking().Where(m => m.Url.ToUpper() == url.ToUpper() || url.ToUpper().StartsWith(m.Url)).ToList();
                // With no match, the server name and port stay empty strings and the proxy below
                // is created with those empty values.
                if (sc.Count > 0)
                {
                    var agent = sc.FirstOrDefault().WebApplication.Farm.ProvisionAgents.FirstOrDefault();
                    serverName = agent.ServerName;
                    port = agent.Port;
                    taskSettings.SourceAgent.AgentName = serverName;
                    taskSettings.SourceAgent.AgentPortNumber = port;
                }
                // The value returned by IsAgentAvailable is not read. True means that creating the
                // proxy and making the call completed without throwing, and any exception there
                // gives false.
                Binding clientBinding = new Binding();
                try
                {
                    var proxy = clientBinding.CreateProxy(serverName, port);
                    proxy.IsAgentAvailable();
                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "IsAgentExists", ex.Message); return false; }
        }
        /// <summary>
        /// Runs only when a welcome page is set. The lookups and the start of the UI run on the
        /// calling thread; the agent check, connection, farm-admin check and saves run inside
        /// Task.Run. Failures inside the task are logged or shown on a failure page rather than
        /// propagated to the caller.
        /// </summary>
        public void WelcomePageLoad()
        {
            if (welcome != null)
            {
                try
                {
                    #region Variable Declaration
                    string connectionString = new DBConnectionString().GetConnectionString();
                    bool isWebConnected = false;
                    ContextInfo welcomeList = contextInfo;

                    // When no ContextInfo was passed in, the first entry in the welcome page's
                    // switch list is used. If neither exists, the dereference that follows throws
                    // and the outer catch logs it.
                    if (welcomeList == null && welcome.welcomeSwitchcontext.dataCollection.Items.Count > 0)
                    {
                        welcomeList = welcome.welcomeSwitchcontext.dataCollection.Items[0] as ContextInfo;
                    }
                    System.Net.NetworkCredential credential = null;
                    #endregion Variable Declaration
                    _url = welcomeList.webUrl;
                    var sharepointContext = new SharePointContext(connectionString);
                    try
                    {
                        // The URL must match exactly, unlike the case-insensitive lookup in
                        // IsAgentExists. With no match, FirstOrDefault gives Guid.Empty.
                        webApplicationGuid = sharepointContext.ProvisionSiteCollections.Where(m => m.Url == _url).Select(m => m.WebApplication.UniqueId).FirstOrDefault();
                    }
                    finally
                    {
                        if (sharepointContext != null)
                            (sharepointContext).Dispose();
                    }
                    taskSettings.SourceSite.WebApplicationUniqueId = webApplicationGuid;
                    txtUrl.Text = _url;
                    UserName1 = welcomeList.userName;
                    // This local Home is what the success-path lambdas below capture as home, not
                    // the home field.
                    Home home = App.Current.MainWindow as Home;
                    if ((welcome != null) && (welcome.credentialDialog != null))
                    {
                        welcome.credentialDialog.Close();
                    }
                    Task.Run(async () =>
                    {
                        // CanContinue is set inside the dispatcher action. Awaiting BeginInvoke
                        // holds this task until that action, including the modal dialogs, has
                        // finished, so the check below sees the user's answer. No sets it false;
                        // Yes followed by a cancelled registration sets it false; a completed
                        // registration sets it true.
                        bool CanContinue = true;
                        if (Cts.IsCancellationRequested)
                        {
                            welcome.MessagePanel.Visibility = Visibility.Visible;
                            welcome.ConnectingMessagePanel.Visibility = Visibility.Collapsed;
                            return;
                        }
                        // isWebConnected first records agent availability and is reused afterwards
                        // for the connection result.
                        isWebConnected = IsAgentExists(_url);
                        if (!isWebConnected)
                        {
                            await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                if (this.home == null)
                                {
                                    this.home = App.Current.MainWindow as Home;
                                }
                                welcome.ConnectingMessagePanel.Visibility = Visibility.Collapsed;
                                welcome.MessagePanel.Visibility = Visibility.Visible;
                                string message = "SharePoint Server '" + welcomeList.agentName + "' is not configured properly or has been removed. Do you wish to configure the target SharePoint Server now?";
                                ConfirmClose cc = new ConfirmClose();
                                cc.txtMessage.Text = message;
                                cc.Height = 170;
                                cc.Width = 400;
                                cc._YesNoPanel.Visibility = Visibility.Visible;
                                cc.Owner = this.home;
                                cc.ShowDialog();
                                if (cc.Result == MessageBoxResult.Yes)
                                {
                                    // The registration dialog opens with the agent's server name
                                    // and port prefilled, and the server name cannot be edited.
                                    RegisterAgent ra = new RegisterAgent(welcome.welcomeSwitchcontext);
                                    ra.txtServerName.IsEnabled = false;
                                    ra.txtServerName.Text = welcomeList.agentName;
                                    ra.txtPortNumber.Text = welcomeList.portNumber;
                                    ra.Owner = this.home;
                                    ra.Activate();
                                    ra.ShowDialog();
                                    if (ra.DialogResult.Value)
                                    {
                                        CanContinue = true;
                                        welcome.ConnectingMessagePanel.Visibility = Visibility.Visible;
                                        welcome.MessagePanel.Visibility = Visibility.Collapsed;
                                    }
                                    else
                                    {
                                        CanContinue = false;
                                        return;
                                    }
                                }
                                else if (cc.Result == MessageBoxResult.No)
                                {
                                    CanContinue = false;
                                }
                            }));
                        }
                        if (!CanContinue) { return; }
                        if (!string.IsNullOrEmpty(_url))
                        {
                            taskSettings.SourceSite.URL = _url;
                            // The saved integer authentication index is cast straight to the enum,
                            // the same mapping the Provider property uses.
                            taskSettings.SourceSite.AuthenticationMode = (Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode)welcomeList.authentication;

                            if (taskSettings.SourceSite.AuthenticationMode == Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode.UsingNetworkCredentialWithKerberos)
                            {
                                // In this mode the request manager is built with a null
                                // credential.
                                requestManger = new HttpRequestManager(credential, RequestParityProvider.GetRequestParity(), taskSettings.SourceSite.AuthenticationMode);
                            }
                            else
                            {
                                // The credential comes from the profile store by the saved user
                                // name, not from the form.
                                credential = (ProfileManagerBase.GetNetworkCredential(welcomeList.userName) as System.Net.NetworkCredential);
                                UserName1 = (welcomeList.userName);

                                if (taskSettings.SourceSite.AuthenticationMode == Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode.UsingNetworkCredential)
                                {
                                    taskSettings.SourceSite.DomainUserName = credential.UserName;
                                }
                                else
                                {
                                    taskSettings.SourceSite.DomainUserName = credential.Domain + "\\" + credential.UserName;
                                }
                                requestManger = new HttpRequestManager(credential, RequestParityProvider.GetRequestParity(), taskSettings.SourceSite.AuthenticationMode);
                                // From here on, the credential is whatever instance the request
                                // manager reports, and the later steps use that one.
                                credential = requestManger.Credentials as System.Net.NetworkCredential;
                                string lastMessage = "";

                                try
                                {
                                    // A connection is attempted only when both the user name and
                                    // the password are non-empty. Otherwise a ContextLogin dialog
                                    // is shown on the UI thread to collect them.
                                    if (credential.UserName != "" && credential.Password != "")
                                    {
                                        try
                                        {
                                            if (_url.EndsWith("/"))
                                            {
                                                _url = _url.TrimEnd('/');
                                            }
                                            _url = System.Web.HttpUtility.UrlDecode(_url);
                                            web = requestManger.Connect(_url, ref lastMessage, null);
                                            isWebConnected = true;
                                        }
                                        catch (Exception exe)
                                        {
                                            isWebConnected = false;
                                            // This failure page is posted without being awaited.
                                            // The checks are case-sensitive substring tests on the
                                            // exception message: "Unauthorized" maps to the 401
                                            // text, "Access denied" to the permission text, and
                                            // anything else shows the raw message.
                                            App.Current.Dispatcher.BeginInvoke(new Action(() =>
                                            {
                                                if (this.home == null)
                                                {
                                                    this.home = App.Current.MainWindow as Home;
                                                }
                                                welcome.MessagePanel.Visibility = Visibility.Visible;
                                                welcome.ConnectingMessagePanel.Visibility = Visibility.Collapsed;
                                                this.home.isConnecting = false;
                                                AgentNotExits bCancel = new AgentNotExits(this.home);
                                                if (exe.Message.Contains("Unauthorized"))
                                                {
                                                    bCancel.lblValueErrorCode.Text = "The remote server returned an error: (401) Unauthorized. Please contact your SharePoint Farm Administrator to check your user credentials.";
                                                }
                                                else if (exe.Message.Contains("Access denied"))
                                                {
                                                    bCancel.lblValueErrorCode.Text = "Access denied. You do not have permission to perform this action or access this resource. Please contact your SharePoint Farm Administrator to check your user credentials.";
                                                }
                                                else
                                                {
                                                    bCancel.lblValueErrorCode.Text = "Unable to connect to SharePoint Site due to the following error  \n\n" + exe.Message;
                                                }
                                                this.home.mainFrame.Navigate(bCancel);
                                                this.home.ProcessStatusPopup.Visibility = Visibility.Collapsed;
                                            }));
                                        }
                                    }
                                    else
                                    {
                                        await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                                        {
                                            welcome.MessagePanel.Visibility = Visibility.Visible;
                                            welcome.ConnectingMessagePanel.Visibility = Visibility.Collapsed;
                                            Home mainHome = App.Current.MainWindow as Home;
                                            welcome.credentialDialog = new ContextLogin(welcome, welcomeList);
                                            welcome.credentialDialog.Owner = mainHome;
                                            welcome.credentialDialog.Activate();
                                            welcome.credentialDialog.ShowDialog();
                                        }));
                                    }
                                    // On success the context page is shown first. The farm-admin
                                    // check, the web application favourite flag, the user id and
                                    // the SourceSite fields follow in the background.
                                    if (isWebConnected)
                                    {
                                        await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                                        {
                                            if (Cts.IsCancellationRequested)
                                            {
                                                welcome.MessagePanel.Visibility = Visibility.Visible;
                                                welcome.ConnectingMessagePanel.Visibility = Visibility.Collapsed;
                                                return;
                                            }
                                            welcome.MessagePanel.Visibility = Visibility.Visible;
                                            welcome.ConnectingMessagePanel.Visibility = Visibility.Collapsed;
                                            home.contextpage = new contextPage(this, taskSettings, mMode);
                                            home.mainFrame.Navigate(home.contextpage);
                                            home.contextpage.SPConnectionPanel.Visibility = Visibility.Visible;
                                            home.contextpage.ConnectingPanel.Visibility = Visibility.Collapsed;
                                        }));
                                        await ValidateUserForWebApplicationScope(credential, home);
                                        using (var provisionContext = new SharePointContext(connectionString))
                                        {
                                            if (welcome != null)
                                            {
                                                // The web application id set at the start from the
                                                // URL lookup picks the row to flag as favourite.
                                                // When no row matches, nothing is saved.
                                                var webappObj = provisionContext.ProvisionWebApplications.Where(m => m.UniqueId == this.taskSettings.SourceSite.WebApplicationUniqueId).FirstOrDefault();
                                                {
                                                    if (webappObj != null)
                                                    {
                                                        webappObj.IsFavorite = true;
                                                        await provisionContext.SaveChangesAsync();
                                                    }
                                                }
                                            }
                                        }
                                        sitecollection_Name = web.Title;
                                        // The id is queried with the saved profile user name.
                                        // Convert.ToInt64 throws on a non-numeric result, and the
                                        // catch below logs it.
                                        userID = Convert.ToInt64(web.QueryUserID(UserName1, Pelvera.SharePoint.Remoting.RequestManagement.UserIDQueryType.NetbiosDomainAndUsername, ref lastMessage));
                                        // IsRootWeb is only ever set to true, when the root web's
                                        // URL equals this web's URL. Otherwise it keeps its
                                        // previous value.
                                        SPWeb rootWeb = web.GetRootWeb(web);
                                        if (rootWeb != null)
                                        {
                                            if (rootWeb.Url == web.Url)
                                            {
                                                taskSettings.SourceSite.IsRootWeb = true;
                                            }
                                        }
                                        taskSettings.SourceSite.WebId = web.ID.ToString();
                                        taskSettings.SourceSite.ServerVersion = web.Version.Major.ToString();
                                        taskSettings.SourceSite.Provider = requestManger.Provider;
                                        taskSettings.SourceSite.Scope = 2;
                                        taskSettings.SourceSite.UserId = userID.ToString();

                                        if (taskSettings.SourceSite.AuthenticationMode == SPAuthenticationMode.UsingNetworkCredential)
                                        {
                                            UserName1 = (credential.UserName);
                                        }
                                        else
                                        {
                                            UserName1 = credential.Domain + "\\" + credential.UserName;
                                        }
                                        // AddProfile is async void and is not awaited, so it runs
                                        // alongside the UI update. It reads web and userID, which
                                        // is why both are assigned before this call.
                                        AddProfile(connectionString, credential.UserName, _url);
                                        await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                                        {
                                            if (Cts.IsCancellationRequested)
                                            {
                                                welcome.MessagePanel.Visibility = Visibility.Visible;
                                                welcome.ConnectingMessagePanel.Visibility = Visibility.Collapsed;
                                                return;
                                            }
                                            cbProfileList.Text = UserName1;
                                            home.contextpage.txtWebTitle.Text = web.Title;
                                            if (credential.Domain != "")
                                            {
                                                home.contextpage.txtUserName.Text = credential.Domain + "\\" + credential.UserName;
                                                home.contextpage.txtUserName.Tag = credential.Domain + "\\" + credential.UserName;
                                            }
                                            else
                                            {
                                                home.contextpage.txtUserName.Text = credential.UserName;
                                                home.contextpage.txtUserName.Tag = credential.UserName;
                                            }
                                            // The existence check goes through the main window's
                                            // welcome page, but the reload calls go through this
                                            // control's welcome field.
                                            if (home.welcomeContainer.welcomePage != null && home.welcomeContainer.welcomePage.welcomeSwitchcontext != null)
                                            {
                                                welcome.welcomeSwitchcontext.SiteCollectionLoad();
                                                welcome.welcomeSwitchcontext.FavoriteWebApplicationLoad();
                                            }
                                        }));
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "WelocmePageLoad()", ex.Message);
                                }
                            }
                        }
                        else
                        {
                            MessageBox.Show("Specify a valid site url");
                        }
                        // On failure, an existing context page is left in a reduced state: its
                        // second and third menu items are disabled (this needs at least three
                        // items) and a Reconnect action is added. The user name is still shown.
                        if (!isWebConnected)
                        {
                            try
                            {
                                await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    if (Cts.IsCancellationRequested)
                                    {
                                        welcome.MessagePanel.Visibility = Visibility.Visible;
                                        welcome.ConnectingMessagePanel.Visibility = Visibility.Collapsed;
                                        return;
                                    }
                                    home = App.Current.MainWindow as Home;
                                    if (home.contextpage != null)
                                    {
                                        home.contextpage.SPConnectionPanel.Visibility = Visibility.Visible;
                                        home.contextpage.ConnectingPanel.Visibility = Visibility.Collapsed;
                                        MetroMenuItem secondItem = home.contextpage.dataCollection.Items[1] as MetroMenuItem;
                                        secondItem.IsEnableItem = false;
                                        MetroMenuItem thirdItem = home.contextpage.dataCollection.Items[2] as MetroMenuItem;
                                        thirdItem.IsEnableItem = false;
                                        ActionItem reconnect = new ActionItem();
                                        reconnect.Image = "../Images/reconnect.png";
                                        reconnect.Name = "Reconnect";
                                        home.contextpage.ActionItems.Add(reconnect);
                                        if (credential.Domain != "")
                                        {
                                            home.contextpage.txtUserName.Text = credential.Domain + "\\" + credential.UserName;
                                            home.contextpage.txtUserName.Tag = credential.Domain + "\\" + credential.UserName;
                                            return;
                                        }
                                        home.contextpage.txtUserName.Text = credential.UserName;
                                        home.contextpage.txtUserName.Tag = credential.UserName;
                                    }
                                }));
                            }
                            catch (Exception ex)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "WelocmePageLoad()", ex.Message);
                            }
                        }
                    });
                }
                catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "WelocmePageLoad()", ex.Message); }
            }
        }
        /// <summary>
        /// Shows a modal confirmation with the given text and returns the user's choice. Ownership
        /// is set through the native window handle of the main window. An exception returns
        /// MessageBoxResult.None.
        /// </summary>
        public MessageBoxResult CloseAction(string message)
        {
            try
            {
                Home _home = App.Current.MainWindow as Home;
                MessageBoxResult result = MessageBoxResult.None;
                ConfirmClose win = new ConfirmClose();
                win.txtMessage.Text = message;

                WindowInteropHelper helper = new WindowInteropHelper(win);
                helper.Owner = new WindowInteropHelper(_home).Handle;

                win.ShowDialog();
                result = win.Result;
                return result;
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "CloseAction()", ex.Message); return MessageBoxResult.None; }
        }
        /// <summary>
        /// Inserts a Job row named "Dashboard" for the URL. A second context then reads back the
        /// highest uniqueId among Dashboard jobs for that URL, or 0 if none. That id is sent with a
        /// chart report request covering the last day. The caller must have set web and userID
        /// first.
        /// </summary>
        private async void AddProfile(string connectionString, string userName, string _url)
        {
            using (var context = new SharePointContext(connectionString))
            {
                Job j = new Job();
                j.JobName = "Dashboard";
                j.UserName = userName;
                j.JobStarted = DateTime.Now;
                j.JobEnded = DateTime.Now;
                j.URL = _url;
                j.SiteCollectionUrl = _url;
                j.TaskName = "Dashboard";
                context.Jobs.Add(j);
                await context.SaveChangesAsync();
            }
            int JobId;
            using (var ctx = new SharePointContext(connectionString))
            {
                JobId = ctx.Jobs.Where(m => m.JobName == "Dashboard" && m.URL == _url).OrderByDescending(m => m.uniqueId).Select(m => m.uniqueId).FirstOrDefault();
            }
            ReportProperties properties = new ReportProperties("Charts", web.Url, Convert.ToInt64(userID), this.UserName1);
            Pelvera.SPInsight.Common.CommonFunctions commonfun = new Pelvera.SPInsight.Common.CommonFunctions();
            properties.Name = "Chart";
            properties.Url = web.Url;
            properties.Scope = 0;
            properties.DateRange = "Last N Days";
            properties.Days = 1;
            // Days = 1 and the range from yesterday to now describe the same one-day window.
            properties.StartDate = DateTime.Now.AddDays(-1);
            properties.EndDate = DateTime.Now;
            properties.UserId = Convert.ToInt64(userID);
            properties.Category = "WebInstance";

            commonfun.SendMessage(properties, JobId);
        }
        /// <summary>
        /// Any selection change hides the error label and resets the password box to the stored
        /// placeholder and marker, so Credentials reads the profile store until another value is
        /// entered.
        /// </summary>
        private void AuthenticationMode_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                lbLoginUser.Visibility = Visibility.Hidden;
                Password.Password = "Stored Credential";
                Password.Tag = "STORED_PROFILE_PASSWORD";
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "cbProfileList_SelectionChanged", ex.Message); }
        }

        /// <summary>
        /// Index 2 disables the login and message panels, matching the index that PrerequisiteCheck
        /// treats as needing no user name or password.
        /// </summary>
        private void SPConnectOptions_SelectChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                if (SPConnectionForm.SelectedIndex == 2)
                {
                    loginDetailsPanel.IsEnabled = false;

                    MsgPanel.IsEnabled = false;
                }
                else
                {
                    loginDetailsPanel.IsEnabled = true;
                    MsgPanel.IsEnabled = true;
                }
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "SPConnectOptions_SelectChanged", ex.Message); }
        }

        public void LoadProfiles()
        {
            string previousUser = "";
            try
            {
                previousUser = cbProfileList.Text;
                profilecollection.Clear();
                List<string> profileList = ProfileManagerBase.GetProfiles(false).ToList();
                profileList.ForEach(profile =>
                {
                    profilecollection.Add(profile);
                });
                string DomainUserName = Environment.UserDomainName + "\\" + Environment.UserName;
                var matchingToCurrentDomainUser = profilecollection.Where(w => w.Equals(DomainUserName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                if (matchingToCurrentDomainUser == null)
                {
                    profilecollection.Insert(0, DomainUserName);
                }
                cbProfileList.ItemsSource = profilecollection;
                cbProfileList.Text = previousUser;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "CredentialDialog");
            }
        }

        /// <summary>
        /// A click on the border inside a ComboBox template toggles its drop-down. The toggle is
        /// queued on the dispatcher, so it runs after the current mouse event has been handled.
        /// </summary>
        private async void contentPresentor_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            await Dispatcher.BeginInvoke(new Action(() =>
            {
                try
                {
                    if ((sender is Border) && (((Border)sender).TemplatedParent is ComboBox))
                    {
                        ComboBox cb = ((Border)sender).TemplatedParent as ComboBox;

                        if (cb.IsDropDownOpen)
                        {
                            cb.IsDropDownOpen = false;
                        }
                        else
                        {
                            cb.IsDropDownOpen = true;
                        }
                    }
                }
                catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "contentPresentor_MouseLeftButtonDown", ex.Message); }
            }));
        }

        /// <summary>
        /// The getter trims; the setter writes the value as given.
        /// </summary>
        public string UserName
        {
            get { return cbProfileList.Text.Trim(); }
            set { cbProfileList.Text = value; }
        }
        #endregion Button Event

        #region Render Web
        /// <summary>
        /// Tries to read the existing collect-context settings first. When that returns null, it
        /// points IISSettings at the config folder and creates them with the true argument. Errors
        /// are logged.
        /// </summary>
        public void Load()
        {
            try
            {
                string file = TaskManagerBase.ConfigFolderPath;
                collectContexts = Core.Models.CollectContext.CreateInstance(false);
                if (collectContexts == null)
                {
                    string configPath = TaskManagerBase.ConfigFolderPath;
                    Core.Models.IISSettings._filePath = configPath;
                    collectContexts = Core.Models.CollectContext.CreateInstance(true);
                }
            }
            catch (Exception ex)
            { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "Load", ex.Message); }
        }

        #region Web Connect
        /// <summary>
        /// Does all connection work on a thread-pool task. The steps are: agent check, config load,
        /// URL normalisation, Connect, saving the profile, navigating to the context page, then the
        /// user id and SourceSite fields. When these succeed, it runs the farm-admin check, updates
        /// favourites and the header. It requires requestManger to be assigned and taskSettings to
        /// exist.
        /// </summary>
        private Task ConnectWeb(string url, NetworkCredential credential)
        {
            return Task.Run(async () =>
            {
                // Cts is null-checked here because the quick-launch paths can run before any
                // constructor or click has created one.
                if (Cts != null && Cts.IsCancellationRequested)
                {
                    if (selectSiteCollection != null)
                    {
                        selectSiteCollection.SPLC.Visibility = Visibility.Collapsed;
                        selectSiteCollection.MessagePanel.Visibility = Visibility.Visible;
                        selectSiteCollection.ContentPanel.Visibility = Visibility.Visible;
                    }

                    return;
                }
                try
                {
                    bool isConnected = true;
                    try
                    {
                        // The agent check uses the _url field rather than the url parameter, so
                        // callers set _url first.
                        bool agentExists = IsAgentExists(_url);
                        if (!agentExists)
                        {
                            await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                if (Cts != null && Cts.IsCancellationRequested)
                                {
                                    if (selectSiteCollection != null)
                                    {
                                        selectSiteCollection.SPLC.Visibility = Visibility.Collapsed;
                                        selectSiteCollection.MessagePanel.Visibility = Visibility.Visible;
                                        selectSiteCollection.ContentPanel.Visibility = Visibility.Visible;
                                    }
                                    return;
                                }
                                Home mainHome = App.Current.MainWindow as Home;
                                AgentNotExits Cancel = new AgentNotExits(mainHome);
                                // The message names the agent that IsAgentExists wrote into
                                // SourceAgent. The return below ends the task without touching
                                // isConnected or the form.
                                Cancel.lblValueErrorCode.Text = "Dockit SharePoint Manager Service is not installed or configured properly in the target SharePoint Server '" + taskSettings.SourceAgent.AgentName + "'.";
                                mainHome.mainFrame.Navigate(Cancel);
                                mainHome.ProcessStatusPopup.Visibility = Visibility.Collapsed;
                            }));
                            return;
                        }
                        Load();
                        string message = string.Empty;
                        // Only the local url is trimmed and decoded. The _url field keeps its
                        // original form and is what SourceSite.URL receives further down.
                        if (url.EndsWith("/"))
                        {
                            url = url.TrimEnd('/');
                        }
                        url = System.Web.HttpUtility.UrlDecode(url);
                        web = requestManger.Connect(url, ref message, null);
                        try
                        {
                            if (credential.Domain != "")
                            {
                                if (!ProfileManagerBase.IsProfileExists(credential.Domain + "\\" + credential.UserName))
                                {
                                    ProfileManagerBase.AddProfile(credential.Domain + "\\" + credential.UserName, credential.Password);
                                }
                            }
                            else if (!ProfileManagerBase.IsProfileExists(credential.UserName))
                            {
                                ProfileManagerBase.AddProfile(credential.UserName, credential.Password);
                            }
                        }
                        catch (Exception ex)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "Load()", "Profile", ex.Message);
                        }
                        await Dispatcher.BeginInvoke(new Action(() =>
                        {
                            if (Cts != null && Cts.IsCancellationRequested)
                            {
                                if (selectSiteCollection != null)
                                {
                                    selectSiteCollection.SPLC.Visibility = Visibility.Collapsed;
                                    selectSiteCollection.MessagePanel.Visibility = Visibility.Visible;
                                    selectSiteCollection.ContentPanel.Visibility = Visibility.Visible;
                                }
                                return;
                            }
                            ContextPanel.Visibility = Visibility.Collapsed;
                            SPConnectionPanel.Visibility = Visibility.Visible;
                            if (home == null)
                            {
                                home = App.Current.MainWindow as Home;
                            }
                            // The first breadcrumb's Tag is set to "Visible" only when a current
                            // page exists and the list is non-empty.
                            if (home.currentPage != null)
                            {
                                home.ProcessStatusPopup.Visibility = Visibility.Collapsed;
                                if (home.breadCrumbList.Count > 0)
                                {
                                    var homeBreadCrumb = home.breadCrumbList[0];
                                    homeBreadCrumb.Tag = "Visible";
                                }
                            }
                            home.contextpage = new contextPage(this, taskSettings, mMode);
                            home.mainFrame.Navigate(home.contextpage);
                            if (welcome != null)
                            {
                                welcome.MessagePanel.Visibility = Visibility.Visible;
                                welcome.ConnectingMessagePanel.Visibility = Visibility.Collapsed;
                            }
                            // On the site-collection path the web application id comes from the
                            // selected site, and the return ends only this UI action, skipping the
                            // breadcrumb title update. The background work continues.
                            if (selectSiteCollection != null)
                            {
                                selectSiteCollection.ContentPanel.Visibility = Visibility.Visible;
                                selectSiteCollection.SPLC.Visibility = Visibility.Collapsed;
                                taskSettings.SourceSite.WebApplicationUniqueId = selectSiteCollection.selectedSite.WebApplicationUniqueId;
                                return;
                            }
                            if (webApplicationGuid != Guid.Empty)
                            {
                                taskSettings.SourceSite.WebApplicationUniqueId = webApplicationGuid;
                                // The second breadcrumb takes the web title only when at least two
                                // breadcrumbs exist.
                                if (home.breadCrumbList.Count > 1)
                                {
                                    BreadcrumbModel model = home.breadCrumbList[1];
                                    model.Title = web.Title;
                                }
                            }
                        }));
                        sitecollection_Name = web.Title;
                        // The user id is queried with the credential's user name, which has no
                        // domain part.
                        string userId = web.QueryUserID(credential.UserName, Pelvera.SharePoint.Remoting.RequestManagement.UserIDQueryType.NetbiosDomainAndUsername, ref message);
                        taskSettings.SourceSite.UserId = userId;
                        userID = Convert.ToInt64(userId);
                        if (taskSettings.SourceSite.AuthenticationMode == SPAuthenticationMode.UsingNetworkCredential)
                        {
                            UserName1 = credential.UserName;
                        }
                        else if (credential.Domain == "")
                        {
                            UserName1 = credential.UserName;
                        }
                        else
                        {
                            UserName1 = credential.Domain + "\\" + credential.UserName;
                        }
                        SPWeb rootWeb = web.GetRootWeb(web);
                        if (rootWeb != null && rootWeb.Url == web.Url)
                        {
                            taskSettings.SourceSite.IsRootWeb = true;
                        }
                        taskSettings.SourceSite.WebId = web.ID.ToString();
                        taskSettings.SourceSite.ServerVersion = web.Version.Major.ToString();
                        taskSettings.SourceSite.Provider = requestManger.Provider;
                        taskSettings.SourceSite.URL = _url;
                        taskSettings.SourceSite.DomainUserName = UserName1;
                        string connectionString = new DBConnectionString().GetConnectionString();
                        // The dashboard job is recorded with the normalized url, while
                        // SourceSite.URL above holds the raw _url.
                        AddProfile(connectionString, UserName1, url);
                    }
                    catch (Exception exe)
                    {
                        // On failure the user sees a failure page. The owning page's content comes
                        // back, and the split view and initializing popups reopen so the user can
                        // retry. The message is chosen the same way as in WelcomePageLoad, but
                        // unknown errors get fixed text instead of the raw message.
                        isConnected = false;
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "Load()", "Web Connect", exe.Message);
                        App.Current.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            if (home == null)
                            {
                                home = App.Current.MainWindow as Home;
                            }
                            AgentNotExits bCancel = new AgentNotExits(home);
                            if (exe.Message.Contains("Unauthorized"))
                            {
                                bCancel.lblValueErrorCode.Text = "The remote server returned an error: (401) Unauthorized. Please contact your SharePoint Farm Administrator to check your user credentials.";
                            }
                            else if (exe.Message.Contains("Access denied"))
                            {
                                bCancel.lblValueErrorCode.Text = "Access denied. You do not have permission to perform this action or access this resource. Please contact your SharePoint Farm Administrator.";
                            }
                            else
                            {
                                bCancel.lblValueErrorCode.Text = "Unable to connect to SharePoint Site due to the following error  \n\nSharePoint Site is unavailable at this time.  Please contact your SharePoint Farm Administrator for more information.";
                            }
                            home.mainFrame.Navigate(bCancel);
                            home.ProcessStatusPopup.Visibility = Visibility.Collapsed;
                            if (selectSiteCollection != null)
                            {
                                selectSiteCollection.ContentPanel.Visibility = Visibility.Visible;
                                selectSiteCollection.SPLC.Visibility = Visibility.Collapsed;
                            }
                            if (home != null && home.welcomeContainer.welcomePage != null)
                            {
                                home.welcomeContainer.welcomePage.popUpSplitView.IsOpen = true;
                            }
                            if (popupInitilizing != null)
                            {
                                popupInitilizing.IsOpen = true;
                            }
                        }));
                    }
                    if (isConnected)
                    {
                        await ValidateUserForWebApplicationScope(credential, home);
                        // The action is an async lambda, so awaiting BeginInvoke completes at its
                        // first await. The header update below is therefore not held back by the
                        // database saves that follow it.
                        await Dispatcher.BeginInvoke(new Action(async () =>
                        {
                            if (Cts != null && Cts.IsCancellationRequested)
                            {
                                if (selectSiteCollection != null)
                                {
                                    selectSiteCollection.SPLC.Visibility = Visibility.Collapsed;
                                    selectSiteCollection.MessagePanel.Visibility = Visibility.Visible;
                                    selectSiteCollection.ContentPanel.Visibility = Visibility.Visible;
                                }
                                return;
                            }
                            try
                            {
                                string connectionString = new DBConnectionString().GetConnectionString();
                                using (var context = new SharePointContext(connectionString))
                                {
                                    // When a site was chosen on the site-collection page, its web
                                    // application is flagged as favourite.
                                    if (selectSiteCollection != null && selectSiteCollection.selectedSite != null)
                                    {
                                        var webApplication = context.ProvisionWebApplications.Where(m => m.UniqueId == selectSiteCollection.selectedSite.WebApplicationUniqueId).FirstOrDefault();
                                        webApplication.IsFavorite = true;
                                        await context.SaveChangesAsync();
                                    }
                                    // Other users' favourites for the same URL lose the
                                    // recently-connected flag, so only the current user's entry
                                    // keeps it.
                                    if (context.Favourites.Where(m => m.Url == _url && m.userName != UserName1).Count() > 0)
                                    {
                                        var otherUserFavourites = context.Favourites.Where(m => m.Url == _url && m.userName != UserName1);
                                        if (otherUserFavourites != null)
                                        {
                                            foreach (Favourites item in otherUserFavourites)
                                            {
                                                item.IsRecentlyConnected = false;
                                            }
                                        }
                                        await context.SaveChangesAsync();
                                    }
                                    // With no selection the first mode is selected. The index is
                                    // saved as AuthenticationMode, and the quick-launch methods
                                    // read 0 and 1 back from it.
                                    if (SPConnectionForm.SelectedIndex == -1)
                                    {
                                        SPConnectionForm.SelectedItem = SPConnectionForm.Items[0];
                                    }
                                    Favourites favourite = new Favourites();
                                    favourite.AuthenticationMode = SPConnectionForm.SelectedIndex;
                                    string separator = "\\";
                                    UserName1 = UserName1.TrimStart(separator.ToCharArray());
                                    var siteCollections = context.ProvisionSiteCollections.AsNoTracking().Where(m => m.Url.ToUpper() == _url.ToUpper() || _url.ToUpper().StartsWith(m.Url)).ToList();
                                    if (siteCollections.Count > 0)
                                    {
                                        var agent = siteCollections.FirstOrDefault().WebApplication.Farm.ProvisionAgents.FirstOrDefault();
                                        favourite.PortNo = agent.Port;
                                    }
                                    favourite.Url = _url;
                                    favourite.userName = UserName1;
                                    favourite.WebTitle = web.Title;
                                    favourite.UserId = userID;
                                    favourite.IsRecentlyConnected = true;
                                    // The agent for a new favourite comes from the first available
                                    // source: the site-collection page's agent selector, the
                                    // already known agentModel, the welcome page's agent selector,
                                    // and finally the first agent in the main window's list.
                                    if (selectSiteCollection != null)
                                    {
                                        if (selectSiteCollection.switchContext != null)
                                        {
                                            agentModel = selectSiteCollection.switchContext.cbAgent.SelectedItem as AgentViewModel;
                                            favourite.Color = agentModel.Color;
                                            favourite.AgentName = agentModel.AgentName;
                                            if (selectSiteCollection.selectedSite != null)
                                            {
                                                favourite.WebApplicationGuid = selectSiteCollection.selectedSite.WebApplicationUniqueId;
                                            }
                                        }
                                    }
                                    else if (agentModel != null)
                                    {
                                        favourite.Color = agentModel.Color;
                                        favourite.AgentName = agentModel.AgentName;
                                        favourite.WebApplicationGuid = webApplicationGuid;
                                    }
                                    else
                                    {
                                        Home mainHome = App.Current.MainWindow as Home;
                                        if (mainHome.welcomeContainer.welcomePage != null && mainHome.welcomeContainer.welcomePage.welcomeSwitchcontext != null)
                                        {
                                            agentModel = mainHome.welcomeContainer.welcomePage.welcomeSwitchcontext.cbAgent.SelectedItem as AgentViewModel;
                                            if (agentModel == null && home.HomeViewModel.AgentCollection.Count > 0)
                                            {
                                                agentModel = home.HomeViewModel.AgentCollection[0];
                                            }
                                            if (agentModel != null)
                                            {
                                                favourite.Color = agentModel.Color;
                                                favourite.AgentName = agentModel.AgentName;
                                                favourite.WebApplicationGuid = webApplicationGuid;
                                            }
                                        }
                                    }
                                    // A row for this URL and user is marked recent and its web
                                    // application id refreshed. Otherwise the first row for the
                                    // URL under another user is given to this user, and the newly
                                    // built favourite is not saved. Only when the URL has no rows
                                    // at all is the new favourite inserted.
                                    if (context.Favourites.Where(m => m.Url == _url && m.userName == UserName1).Count() > 0)
                                    {
                                        var existingFavourite = context.Favourites.Where(m => m.Url == _url && m.userName == UserName1).FirstOrDefault();
                                        if (existingFavourite != null)
                                        {
                                            existingFavourite.IsRecentlyConnected = true;
                                            if (selectSiteCollection != null)
                                            {
                                                if (selectSiteCollection.switchContext != null)
                                                {
                                                    existingFavourite.WebApplicationGuid = selectSiteCollection.selectedSite.WebApplicationUniqueId;
                                                }
                                            }
                                            else
                                            {
                                                existingFavourite.WebApplicationGuid = webApplicationGuid;
                                            }
                                            context.SaveChanges();
                                        }
                                    }
                                    else
                                    {
                                        if (context.Favourites.Where(m => m.Url == _url).Count() > 0)
                                        {
                                            var sameUrlFavourite = context.Favourites.Where(m => m.Url == _url).FirstOrDefault();
                                            if (sameUrlFavourite != null)
                                            {
                                                sameUrlFavourite.userName = UserName1;
                                                sameUrlFavourite.UserId = Convert.ToInt64(userID);
                                                await context.SaveChangesAsync();
                                            }
                                        }
                                        else
                                        {
                                            context.Favourites.Add(favourite);
                                            await context.SaveChangesAsync();
                                        }
                                        // The welcome page lists are reloaded only when a
                                        // favourite row was reassigned or added, not when an
                                        // existing row was updated.
                                        Home reloadHome = App.Current.MainWindow as Home;
                                        if (reloadHome.welcomeContainer.welcomePage != null && reloadHome.welcomeContainer.welcomePage.welcomeSwitchcontext != null)
                                        {
                                            reloadHome.welcomeContainer.welcomePage.welcomeSwitchcontext.SiteCollectionLoad();
                                            reloadHome.welcomeContainer.welcomePage.welcomeSwitchcontext.FavoriteWebApplicationLoad();
                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "Load()", "Favourite", ex.Message);
                            }
                        }));
                        await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            home.contextpage.SPConnectionPanel.Visibility = Visibility.Visible;
                            home.contextpage.ConnectingPanel.Visibility = Visibility.Collapsed;
                            home.contextpage.txtWebTitle.Text = web.Title;
                            if (credential.Domain != "")
                            {
                                home.contextpage.txtUserName.Text = credential.Domain + "\\" + credential.UserName;
                                home.contextpage.txtUserName.Tag = credential.Domain + "\\" + credential.UserName;
                            }
                            else
                            {
                                home.contextpage.txtUserName.Text = credential.UserName;
                                home.contextpage.txtUserName.Tag = credential.UserName;
                            }
                            home.contextpage.txtProgressMessage.Text = "Your dashboard is getting ready...";
                        }));
                    }
                    else
                    {
                        // The form returns and the Connect button is re-enabled, since
                        // ConnectSource disabled it before connecting.
                        await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            SPConnectionPanel.Visibility = Visibility.Visible;
                            ContextPanel.Visibility = Visibility.Collapsed;
                            btConnect.IsEnabled = true;
                        }));
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "Load", ex.Message);
                }
            });
        }
        #endregion Web Connect
        #endregion Render Web
        #region CredentialDialog
        /// <summary>
        /// Maps the connection-form index directly to the enum value, so the order of the combo
        /// items must follow the enum's order.
        /// </summary>
        public Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode Provider
        {
            get { return ((Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode)SPConnectionForm.SelectedIndex); }
            set { SPConnectionForm.SelectedIndex = ((int)value); }
        }

        private System.Net.ICredentials _credentials;

        /// <summary>
        /// Decides the credential in a fixed order. The current Windows user gets
        /// DefaultCredentials and any typed password is ignored. The stored-password marker in Tag
        /// reads the profile store. Otherwise the text is parsed into user and domain and combined
        /// with the typed password. If parsing fails, it logs and falls back to DefaultCredentials.
        /// </summary>
        public System.Net.ICredentials Credentials
        {
            get
            {
                string domainName = string.Empty;
                string userName = string.Empty;
                string password = Password.Password;
                string CurrentUser = Environment.UserDomainName + "\\" + Environment.UserName;
                if (string.Equals(CurrentUser, cbProfileList.Text, StringComparison.InvariantCultureIgnoreCase))
                {
                    return System.Net.CredentialCache.DefaultCredentials;
                }

                if (string.Compare(Password.Tag.ToString(), "STORED_PROFILE_PASSWORD", StringComparison.InvariantCultureIgnoreCase) == 0)
                {
                    return ProfileManagerBase.GetNetworkCredential(cbProfileList.Text);
                }
                else
                {
                    if (TaskManagerBase.GetUserAndDomainName(cbProfileList.Text.Trim(), out userName, out domainName))
                    {
                        return new System.Net.NetworkCredential(userName, password, domainName);
                    }
                    else
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CredentialDialog", "Credentials", "Due to domain username parse error, default credential is returned");
                        return System.Net.CredentialCache.DefaultCredentials;
                    }
                }
            }
            set
            {
                // The setter keeps the value in a backing field.
                _credentials = value;
            }
        }

        #region NewFormatCode
        /// <summary>
        /// Reads the URL from the form, checks the agent first (showing the failure page with no
        /// message), then builds the credential and request manager for the selected mode and calls
        /// ConnectSource. The finally block records the URL in the favourite URL setting whatever
        /// the outcome, including when it is empty.
        /// </summary>
        private void Connect()
        {
            try
            {
                System.Net.NetworkCredential credential = null;
                string urltrim = txtUrl.Text.Trim();
                _url = urltrim;
                bool isWebConnected = IsAgentExists(_url);
                if (!isWebConnected)
                {
                    Home h = App.Current.MainWindow as Home;
                    AgentNotExits Cancel = new AgentNotExits(h);
                    h.mainFrame.Navigate(Cancel);
                    return;
                }
                if (!string.IsNullOrEmpty(urltrim))
                {
                    taskSettings.SourceSite.AuthenticationMode = (Provider);

                    // In this mode the form's credential is read only to fill DomainUserName. The
                    // request manager is built with a null credential, and the credential passed
                    // on is whatever the request manager reports.
                    if (Provider == Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode.UsingNetworkCredentialWithKerberos)
                    {
                        credential = (Credentials as System.Net.NetworkCredential);
                        taskSettings.SourceSite.DomainUserName = credential.UserName;
                        taskSettings.SourceSite.AuthenticationMode = Provider;
                        requestManger = new HttpRequestManager(null, RequestParityProvider.GetRequestParity(), Provider, form: null);
                        credential = requestManger.Credentials as System.Net.NetworkCredential;
                        ConnectSource(credential);
                    }
                    else if (Provider == SPAuthenticationMode.UsingNetworkCredential)
                    {
                        // A saved profile supplies the credential; otherwise the combo text and
                        // typed password are used with no domain. DomainUserName holds just the
                        // user name.
                        if (ProfileManagerBase.IsProfileExists(cbProfileList.Text))
                        {
                            credential = (Credentials as System.Net.NetworkCredential);
                        }
                        else
                        {
                            credential = new System.Net.NetworkCredential(cbProfileList.Text, Password.Password);
                        }
                        taskSettings.SourceSite.DomainUserName = credential.UserName;
                        requestManger = new HttpRequestManager(credential, RequestParityProvider.GetRequestParity(), Provider);
                        credential = requestManger.Credentials as System.Net.NetworkCredential;
                        ConnectSource(credential);
                    }
                    else
                    {
                        if (ProfileManagerBase.IsProfileExists(cbProfileList.Text))
                        {
                            credential = (Credentials as System.Net.NetworkCredential);
                            taskSettings.SourceSite.DomainUserName = credential.Domain + "\\" + credential.UserName;
                        }
                        else
                        {
                            credential = new System.Net.NetworkCredential(cbProfileList.Text, Password.Password.TrimStart());
                            taskSettings.SourceSite.DomainUserName = credential.UserName;
                        }
                        taskSettings.SourceSite.AuthenticationMode = Provider;
                        requestManger = new HttpRequestManager(credential, RequestParityProvider.GetRequestParity(), Provider);

                        credential = requestManger.Credentials as System.Net.NetworkCredential;
                        ConnectSource(credential);
                    }
                }
                else
                {
                    MessageBox.Show("Specify a valid site url");
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "ConnectSource()", ex.Message);
            }
            finally
            {
                AddToFavouriteUrl(txtUrl.Text.Trim());
            }
        }

        /// <summary>
        /// Disables Connect before awaiting ConnectWeb. The button is re-enabled only on
        /// ConnectWeb's failure path. The local _url shadows the field and is read from the form
        /// again. Because the method is async void, exceptions after the await are handled by its
        /// own catch.
        /// </summary>
        private async void ConnectSource(System.Net.NetworkCredential credential)
        {
            try
            {
                try
                {
                    string _url = txtUrl.Text.Trim();
                    if (!string.IsNullOrEmpty(_url))
                    {
                        btConnect.IsEnabled = false;
                        await ConnectWeb(_url, credential);
                    }
                    else
                    {
                        MessageBox.Show("Specify a valid site url");
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "ConnectSource()", ex.Message);
                }
            }
            finally
            {
                AddToFavouriteUrl(txtUrl.Text.Trim());
            }
        }
        #endregion NewFormatCode

        /// <summary>
        /// Adds the URL to the saved favourite URL setting and persists it. Nothing happens when
        /// the setting is null or the exact string is already present, which is why the two calls
        /// made per connection do not create duplicates.
        /// </summary>
        private void AddToFavouriteUrl(string url)
        {
            try
            {
                if (Properties.Settings.Default.FavouriteURL != null && !Properties.Settings.Default.FavouriteURL.Contains(url))
                {
                    Properties.Settings.Default.FavouriteURL.Add(url);
                    Properties.Settings.Default.Save();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "AddToFavouriteUrl", ex.Message);
            }
        }
        #endregion CredentialDialog
        #region Web Application
        /// <summary>
        /// Sets IsFarmAdministrator when the credential's user belongs to Farm Administrators on
        /// the central admin site. It finds the agent through the context page's connectAgent URL,
        /// so the context page must already exist; both callers create it first. Errors are logged,
        /// and the flag is left unchanged.
        /// </summary>
        public async Task ValidateUserForWebApplicationScope(System.Net.NetworkCredential credential, Home _home)
        {
            await Task.Run(async () =>
            {
                try
                {
                    string serverName = "";
                    if (serverName == "")
                    {
                        string connectionString = new DBConnectionString().GetConnectionString();
                        var sharepointContext = new SharePointContext(connectionString);
                        var sc = sharepointContext.ProvisionSiteCollections.AsNoTracking().Where(m => m.Url.ToUpper() == _home.contextpage.connectAgent._url.ToUpper()).ToList();
                        if (sc.Count > 0)
                        {
                            var agent = sc.FirstOrDefault().WebApplication.Farm.ProvisionAgents.FirstOrDefault();
                            serverName = agent.ServerName;
                        }
                    }
                    string adminUrl = "";
                    // The agent list belongs to the UI, so it is read on the dispatcher. A
                    // connected agent supplies its CentralAdminUrl directly; otherwise the URL
                    // comes from the agent settings file. Without a welcome page the quick-launch
                    // favourite's agent is used. A return here leaves only the lambda.
                    await Dispatcher.BeginInvoke(new Action(() =>
                    {
                        if (_home.welcomeContainer.welcomePage != null)
                        {
                            var items = _home.welcomeContainer.welcomePage.welcomeSwitchcontext.cbAgent.ItemsSource as ObservableCollection<AgentViewModel>;
                            if (items.Count > 0)
                            {
                                var item = items.Where(m => m.AgentName == serverName).FirstOrDefault();
                                if (item != null)
                                {
                                    if (item.AgentStatus == "Connected")
                                    {
                                        adminUrl = item.CentralAdminUrl;
                                        return;
                                    }
                                    adminUrl = GetCentralAdminUrl(item.AgentName);
                                    return;
                                }
                            }
                        }
                        else if (launchSite != null)
                        {
                            string agentName = launchSite.AgentName;
                            adminUrl = GetCentralAdminUrl(agentName);
                        }
                    }));
                    // The request manager takes its provider from the context page's SourceSite.
                    // The _url field is normalized as elsewhere, but the connection itself goes to
                    // adminUrl.
                    HttpRequestManager request = new HttpRequestManager((credential), RequestParityProvider.GetRequestParity(), _home.contextpage.taskSettings.SourceSite.Provider);
                    string message = string.Empty;
                    SPWeb spWeb = null;
                    try
                    {
                        if (_url.EndsWith("/"))
                        {
                            _url = _url.TrimEnd('/');
                        }
                        _url = System.Web.HttpUtility.UrlDecode(_url);
                        spWeb = request.Connect(adminUrl, ref message, null);
                    }
                    catch (Exception exe)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "ValidateUserForWebApplicationScope()", "web", exe);
                    }
                    if (spWeb != null)
                    {
                        Pelvera.SharePoint.Remoting.SPVersion version = spWeb.Version;
                        string userID = spWeb.QueryUserID((credential).UserName, UserIDQueryType.NetbiosDomainAndUsername, ref message);
                        // Major version 12 uses the separate GetAssociateUsersFromGroup2007 call,
                        // which compares the ids as strings. Every other version loads the group's
                        // users through the client object model and compares them numerically.
                        if (version.Major != 12)
                        {
                            Microsoft.SharePoint.Client.Group group = spWeb.ClientContext.Web.SiteGroups.Where(m => m.LoginName == "Farm Administrators").FirstOrDefault();
                            if (group != null)
                            {
                                spWeb.ClientContext.Load(group, m => m.Users);
                                spWeb.ClientContext.ExecuteQuery();
                            }
                            foreach (Microsoft.SharePoint.Client.User spUser in group.Users)
                            {
                                if (spUser.Id == Convert.ToInt32(userID))
                                {
                                    IsFarmAdministrator = true;
                                    break;
                                }
                            }
                        }
                        else
                        {
                            Pelvera.SharePoint.Remoting.SharePointUserCollection _Admintratorlist = spWeb.GetAssociateUsersFromGroup2007("Farm Administrators");
                            foreach (Pelvera.SharePoint.Remoting.SharePointUser _User in _Admintratorlist)
                            {
                                if (_User.ID == (userID))
                                {
                                    IsFarmAdministrator = true;
                                    break;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "ValidateUserForWebApplicationScope()", ex);
                }
            });
        }
        #endregion Web Application
        /// <summary>
        /// Returns the CentralAdminUrl of the first configured agent with this name. It returns an
        /// empty string when the settings cannot be read, or when an exception occurs, for example
        /// when no agent matches; that case is logged.
        /// </summary>
        private string GetCentralAdminUrl(string agentName)
        {
            string centralAdminUrl = "";
            try
            {
                string file = TaskManagerBase.ConfigFolderPath;
                AgentSettings xmlSettings = AgentSettings.CreateInstance(false);
                if (xmlSettings != null)
                {
                    var item = xmlSettings.contextList.Where(m => m.AgentName == agentName).FirstOrDefault();
                    centralAdminUrl = item.CentralAdminUrl;
                    return centralAdminUrl;
                }
                return centralAdminUrl;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "GetCentralAdminUrl()", ex);
            }
            return centralAdminUrl;
        }

        /// <summary>
        /// Connects with a saved favourite's profile credential. The saved index 0 maps to the
        /// enum's default value, 1 to UsingNetworkCredential, and every other index to enum value
        /// 4. For example, a favourite saved with index 2 connects with value 4. launchSite is kept
        /// for the central admin lookup.
        /// </summary>
        public async void ConnectUsingQuickLaunch(Favourites launch)
        {
            try
            {
                launchSite = launch;
                Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode selectIndex = (Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode)4;
                System.Net.NetworkCredential userCredential = ProfileManagerBase.GetNetworkCredential(launch.userName) as System.Net.NetworkCredential;

                if (launch.AuthenticationMode == 0)
                {
                    selectIndex = default(Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode);
                }
                else if (launch.AuthenticationMode == 1)
                {
                    selectIndex = Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode.UsingNetworkCredential;
                }
                _url = launch.Url;
                UserName1 = launch.userName;
                webApplicationGuid = launch.WebApplicationGuid;
                requestManger = new HttpRequestManager(userCredential, RequestParityProvider.GetRequestParity(), selectIndex);
                await ConnectWeb(launch.Url, userCredential);
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "ConnectUsingQuickLaunch()", ex); }
        }

        /// <summary>
        /// Works like quick launch with the same index mapping. It leaves webApplicationGuid and
        /// launchSite as they were.
        /// </summary>
        public async void ConnectUsingRecentCredential(string url, string userName, int authenticationMode)
        {
            try
            {
                Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode selectIndex = (Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode)4;
                System.Net.NetworkCredential userCredential = ProfileManagerBase.GetNetworkCredential(userName) as System.Net.NetworkCredential;

                if (authenticationMode == 0)
                {
                    selectIndex = default(Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode);
                }
                else if (authenticationMode == 1)
                {
                    selectIndex = Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode.UsingNetworkCredential;
                }
                _url = url;
                UserName1 = userName;
                requestManger = new HttpRequestManager(userCredential, RequestParityProvider.GetRequestParity(), selectIndex);
                await ConnectWeb(url, userCredential);
            }
            catch (Exception exe) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "ConnectUsingRecentCredential()", exe); }
        }

        /// <summary>
        /// Gives the site-collection page a fresh cancellation source, reloads profiles, and
        /// prefills the mode index, URL and user from the saved context when one exists.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {

                if (selectSiteCollection != null)
                {
                    Cts = new System.Threading.CancellationTokenSource();
                    selectSiteCollection.Cts = Cts;
                }

                LoadProfiles();
                if (contextInfo != null)
                {
                    SPConnectionForm.SelectedIndex = contextInfo.authentication;
                    txtUrl.Text = contextInfo.webUrl;
                    cbProfileList.Text = contextInfo.userName;
                }
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "UserControl_Loaded", ex.Message); }
        }

        /// <summary>
        /// Reloads profiles each time the list opens, so profiles saved since the last load appear.
        /// </summary>
        private void ProfileComboBox_DropDownOpened(object sender, EventArgs e)
        {
            try
            {
                LoadProfiles();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "ProfileComboBox_DropDownOpened", ex.Message);
            }
        }

        private void ProfileComboBox_GotFocus(object sender, RoutedEventArgs e)
        {
            lbLoginUser.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Only when focus arrives by Tab: if the typed user has no saved profile, the placeholder
        /// is cleared so a real password can be entered. The contents are selected so that typing
        /// replaces them.
        /// </summary>
        private void Password_GotKeyboardFocus(object sender, System.Windows.Input.KeyboardFocusChangedEventArgs e)
        {
            try
            {
                if (e.KeyboardDevice.IsKeyDown(System.Windows.Input.Key.Tab))
                {
                    if (!Core.ProfileManagerBase.IsProfileExists(cbProfileList.Text))
                    {
                        Password.Password = "";
                    }
                    ((System.Windows.Controls.PasswordBox)sender).SelectAll();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "Password_GotKeyboardFocus()", ex.Message);
            }
        }
    }
}
