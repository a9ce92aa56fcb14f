/*
 * A WPF dialog that registers the agent service running on a SharePoint server, from a server
 * name, TCP port, user name and farm type. OK validates the form, applies the evaluation limit of
 * one server using the ProvisionAgents table, and then works on a background task. There it probes
 * the agent proxy and either provisions a new agent and adds it to the home window's agent
 * collection, or re-provisions a known server and saves its new port. Which caller constructor was
 * used decides whether the dialog closes itself after success. The port box filters typed
 * characters and rolls back pasted text that does not parse as an integer, using the hasCut and
 * previousPasteText pair.
 */
namespace Pelvera.SPInsight.Dialogs
{
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Core.Communication;

    using System.Windows.Controls.Primitives;
    using System.Collections.Generic;
    using System.Text.RegularExpressions;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using System.Security.Principal;
    using Pelvera.SPInsight.Utilities;
    using Pelvera.SPInsight.UserControls;
    using Pelvera.SPInsight.Core.Common;
    using System.Security.AccessControl;
    using System.Security;
    using System.Linq;
    using System.Management;
    using System.DirectoryServices;
    using System.IO;
    using System.Diagnostics;
    using System.Windows.Input;
    using Pelvera.Windows.Application.Logging;
    using System.Threading.Tasks;
    using Pelvera.SPInsight.Pages;
    /// <summary>
    /// Interaction logic for RegisterAgent.xaml
    /// </summary>
    public partial class RegisterAgent : Window
    {
        /// <summary>
        /// Set by the MainWindow constructor, together with mainWindowActions, which holds the same
        /// object cast to IActions.
        /// </summary>
        MainWindow mainWindow;
        IActions mainWindowActions;
        /// <summary>
        /// Written with connectAgentPortNo just after a new agent is provisioned, holding the
        /// trimmed server name and port that were used.
        /// </summary>
        string connectAgentName;
        string connectAgentPortNo;
        /// <summary>
        /// Non-null only through the SelectAgent constructor. When set, it turns on the SQL
        /// password check, makes the dialog close after a successful run, and has its detail panels
        /// switched by AddAgent.
        /// </summary>
        SelectAgent viewAgent;
        TakeSnapShot takeSnapshot;
        /// <summary>
        /// Set together with takeSnapshot by the TakeSnapShot constructor; stays empty for every
        /// other caller.
        /// </summary>
        string siteUrl = "";
        /// <summary>
        /// Filled by LoadFarmType and bound to cmbFarmType. Because FarmType casts the selected
        /// index straight to SPFarmType, the position of each entry in this list is the enum value
        /// it maps to.
        /// </summary>
        internal List<FarmTypeClass> farmType;
        LiveCompareExplorer liveCompareExplorer;
        /// <summary>
        /// Set only by the Home constructor; a non-null value makes the dialog close after a new
        /// agent is registered. btnOk_Click declares its own local home, which is read from
        /// Application.Current.MainWindow instead.
        /// </summary>
        internal Home home;
        /// <summary>
        /// Armed by Ctrl+V or a right-click in the port box, and disarmed by the next
        /// PortTextBox_TextChanged, which checks that single change.
        /// </summary>
        internal bool hasCut;
        /// <summary>
        /// The port text as it was just before a possible paste; PortTextBox_TextChanged restores
        /// it when the pasted result is not numeric.
        /// </summary>
        string previousPasteText = "";
        /// <summary>
        /// Leaves every caller reference null, so after a successful registration none of the
        /// self-closing checks in btnOk_Click apply.
        /// </summary>
        public RegisterAgent()
        {
            this.InitializeComponent();
        }
        public RegisterAgent(MainWindow mainWindow)
        {
            this.InitializeComponent();
            this.mainWindow = mainWindow;
            this.mainWindowActions = (IActions)mainWindow;
        }
        public RegisterAgent(Home home)
        {
            this.InitializeComponent();
            this.home = home;
        }
        public RegisterAgent(SelectAgent viewAgent)
        {
            this.InitializeComponent();
            this.viewAgent = viewAgent;
        }
        public RegisterAgent(LiveCompareExplorer liveCompareExplorer)
        {
            this.InitializeComponent();
            this.liveCompareExplorer = liveCompareExplorer;
        }
        public RegisterAgent(TakeSnapShot takeSnapshot, string url)
        {
            this.InitializeComponent();
            this.takeSnapshot = takeSnapshot;
            this.siteUrl = url;
        }
        /// <summary>
        /// Maps the combo position to the enum by plain integer cast: index 2 (UAT in
        /// LoadFarmType's list) reads as (SPFarmType)2, and the setter writes the enum's integer
        /// back as the index.
        /// </summary>
        public SPFarmType FarmType
        {
            get { return (SPFarmType)this.cmbFarmType.SelectedIndex; }
            set { this.cmbFarmType.SelectedIndex = (int)value; }
        }

        /// <summary>
        /// Disables OK before any await, so a second click cannot start another run while this one
        /// is in progress. The failure paths of the worker turn it back on.
        /// </summary>
        private async void btnOk_Click(object sender, RoutedEventArgs e)
        {
            this.btnOk.IsEnabled = false;     // to disable the OK button when processing is in progress
            await this.btnOk_Click();
        }
        /// <summary>
        /// Shared by the OK button, Enter in the farm type combo and Enter in the password box;
        /// each caller disables OK first.
        /// </summary>
        private async Task btnOk_Click()
        {
            // These locals are captured by the background lambda and filled on the UI thread,
            // because the worker must not read the controls directly.
            string agentName = string.Empty;
            string agentPortNumber = string.Empty;
            string userName = string.Empty;
            string password = string.Empty;
            Home home = null;
            bool isProvisioned = false;

            // Replacing the placeholder with index 1 (Production) here means selectedIndex, read
            // below, is not 0, so the background block at the "selectedIndex != 0" check runs.
            // ValidateDetails applies the same replacement of the placeholder.
            if (this.cmbFarmType.SelectedIndex == 0)
            {
                this.cmbFarmType.SelectedIndex = 1;
            }
            // Progress is shown before any checks run. Each early exit below hides it again,
            // either directly or through ValidateDetails.
            this.progressBar.Visibility = Visibility.Visible;
            this.txtMessage.Visibility = Visibility.Hidden;

            // The one SharePointContext built here is used both on the UI thread and inside the
            // background task, and the port update later commits through it with a single
            // SaveChanges.
            DBConnectionString dBConnect = new DBConnectionString();

            string connectionString;

            connectionString = dBConnect.GetConnectionString();

            SharePointContext db = new SharePointContext(connectionString);

            var selectedIndex = this.cmbFarmType.SelectedIndex;

            // ValidateDetails has already shown the reason and hidden the progress bar, so only
            // the cursor and the OK button are restored here.
            if (!this.ValidateDetails())
            {
                await this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    this.Cursor = Cursors.Arrow;
                    this.btnOk.IsEnabled = true;
                }));
                return;
            }

            // The expiry check runs after validation, so a blank server or port message takes
            // precedence over the expiry message.
            if (Product.IsEvalPeriodExpired)
            {
                this.txtMessage.Visibility = Visibility.Visible;
                this.txtMessage.Text = "Your evaluation has expired.";
                this.progressBar.Visibility = Visibility.Hidden;
                this.Cursor = Cursors.Arrow;
                this.btnOk.IsEnabled = true;
                return;
            }

            // Count1 counts every registered server and count counts rows matching the trimmed
            // name. With "SP01" stored, entering "SP02" gives count 0 and Count1 1, so it is
            // refused; entering "SP01" again gives count 1 and continues.
            if (Product.EvalType == EvalTypeEnum.EvalVersion)
            {
                var Count1 = (from m in db.ProvisionAgents select m).Count();
                var count = (from m in db.ProvisionAgents where m.ServerName == this.txtServerName.Text.Trim() select m).Count();

                if (count <= 0)
                {
                    if (Count1 > 0)
                    {
                        this.txtMessage.Visibility = Visibility.Visible;
                        this.txtMessage.Text = "For product evaluation, one SharePoint server is allowed to connect.";
                        this.progressBar.Visibility = Visibility.Hidden;
                        this.Cursor = Cursors.Arrow;
                        this.btnOk.IsEnabled = true;
                        return;
                    }
                }
            }

            if (selectedIndex != 0)
            {
                // The database queries and the proxy probe run on a pool thread. Awaiting the task
                // keeps the final cursor reset from running until the work has finished.
                await Task.Run(async () =>
                {
                    try
                    {
                        // The awaited BeginInvoke makes sure the values are copied before the
                        // worker uses them. home stays null if the application's main window is
                        // not a Home.
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            agentName = this.txtServerName.Text.Trim();
                            agentPortNumber = this.txtPortNumber.Text.Trim();
                            userName = this.cmbUserName.Text;
                            password = this.txtPassword.Password;
                            home = Application.Current.MainWindow as Home;
                        }));

                        // This is the gate for the whole registration. When it returns false,
                        // nothing is provisioned and no message is shown; the progress bar is
                        // hidden and OK is re-enabled. viewAgent is set only by the SelectAgent
                        // constructor, and without it the check is skipped.
                        bool requiredPasswordForSql = this.viewAgent == null || await this.viewAgent.CheckPasswordForSqlWithSettingsLoad();

                        if (!requiredPasswordForSql)
                        {
                            await this.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                this.progressBar.Visibility = Visibility.Hidden;
                                this.btnOk.IsEnabled = true;
                            }));
                        }

                        if (requiredPasswordForSql)
                        {
                            // An empty list means the server has not been registered before;
                            // agentName has already been trimmed, so it matches the way the
                            // evaluation check compared names.
                            List<ProvisionAgent> list = (from m in db.ProvisionAgents where m.ServerName == agentName select m).AsEnumerable().ToList();

                            // This Binding supplies CreateProxy, which gives a client for the
                            // agent at the entered name and port; the same instance is used in
                            // both branches below.
                            Binding b = new Binding();

                            // The full version always proceeds. The evaluation version proceeds
                            // only while the home collection is empty. Example: evaluation with
                            // one agent listed and a new server shows the in-progress message and
                            // stops; with a known server it falls through to the update branch.
                            if (Product.EvalType == EvalTypeEnum.EvalVersion && home.HomeViewModel.AgentCollection.Count == 0)
                                isProvisioned = true;
                            else if (Product.EvalType != EvalTypeEnum.EvalVersion)
                                isProvisioned = true;
                            else
                            {
                                isProvisioned = false;
                                if (list.Count == 0 && Product.EvalType == EvalTypeEnum.EvalVersion && home.HomeViewModel.AgentCollection.Count > 0)
                                {
                                    await this.Dispatcher.BeginInvoke(new System.Action(() =>
                                    {
                                        this.txtMessage.Visibility = Visibility.Visible;
                                        this.txtMessage.Text = "already a Dockit SharePoint Manager Service configuration is in progress. Please wait...";
                                        this.progressBar.Visibility = Visibility.Collapsed;
                                    }));
                                    // Leaves only the background lambda; the cursor is still reset
                                    // after the task completes.
                                    return;
                                }
                            }

                            // New server that is allowed to register: probe, provision, refresh
                            // the callers and add it to the home collection, in that order.
                            if (list.Count == 0 && isProvisioned)
                            {
                                // The proxy is probed first, so nothing is provisioned or added to
                                // the home collection when the service does not answer. In this
                                // branch an unreachable service shows the service message.
                                bool isAgentAvailable = b.CreateProxy(agentName, agentPortNumber).IsAgentAvailable();
                                if (isAgentAvailable)
                                {
                                    // ProvisionMessage runs on the UI thread because its FarmType
                                    // argument reads cmbFarmType.
                                    ProvisionManager provisionManager = new ProvisionManager();
                                    await this.Dispatcher.BeginInvoke(new Action(() =>
                                        {
                                            provisionManager.ProvisionMessage(agentName, agentPortNumber, this.FarmType);
                                        }));

                                    this.connectAgentName = agentName;
                                    this.connectAgentPortNo = agentPortNumber;

                                    // A LiveCompareExplorer caller gets a success message and
                                    // reloads its agent list before the new agent is added to the
                                    // home collection.
                                    await this.Dispatcher.BeginInvoke(new System.Action(() =>
                                    {
                                        if (this.liveCompareExplorer != null)
                                        {
                                            this.txtMessage.Visibility = Visibility.Visible;
                                            this.txtMessage.Text = "Registered successfully.";
                                            this.btnOk.IsEnabled = false;
                                            this.liveCompareExplorer.LoadConnectedAgents();
                                        }
                                    }));

                                    // AddAgent reads the farm type combo and may change
                                    // viewAgent's controls, so it runs through the dispatcher.
                                    await this.Dispatcher.BeginInvoke(new System.Action(() =>
                                    {
                                        this.AddAgent(agentName, agentPortNumber);
                                        this.progressBar.Visibility = Visibility.Hidden;
                                    }));

                                    // Each constructor sets only one caller reference, so at most
                                    // one of these three closing blocks can run. The
                                    // LiveCompareExplorer caller also needs a non-null
                                    // SPSearchBox.
                                    if (this.liveCompareExplorer != null && this.liveCompareExplorer.SPSearchBox != null)
                                    {
                                        await this.Dispatcher.BeginInvoke(new System.Action(() =>
                                        {
                                            this.DialogResult = true;
                                            this.Close();
                                        }));
                                    }

                                    if (this.viewAgent != null)
                                    {
                                        await this.Dispatcher.BeginInvoke(new System.Action(() =>
                                        {
                                            this.DialogResult = true;
                                            this.Close();
                                        }));
                                    }

                                    if (this.home != null)
                                    {
                                        await this.Dispatcher.BeginInvoke(new System.Action(() =>
                                        {
                                            this.DialogResult = true;
                                            this.Close();
                                        }));
                                    }
                                }
                                else
                                {
                                    // Shown when the probe returns false; OK is turned back on so
                                    // the user can correct the server or port.
                                    await this.Dispatcher.BeginInvoke(new System.Action(() =>
                                    {
                                        this.txtMessage.Visibility = Visibility.Visible;
                                        this.txtMessage.Text = "Dockit SharePoint Manager Service is not installed or configured properly in the target SharePoint Server.";
                                        this.progressBar.Visibility = Visibility.Hidden;
                                        this.btnOk.IsEnabled = true;
                                    }));
                                }
                            }
                            else
                            {
                                // The database is queried again for the name. This path
                                // re-provisions a server that is already stored and moves it, with
                                // its favourites, to the port just entered.
                                if ((from m in db.ProvisionAgents where m.ServerName == agentName select m).Count() > 0)
                                {
                                    try
                                    {
                                        bool isAgentAvailable = b.CreateProxy(agentName, agentPortNumber).IsAgentAvailable();
                                        if (isAgentAvailable)
                                        {
                                            ProvisionManager provisionManager = new ProvisionManager();
                                            await this.Dispatcher.BeginInvoke(new Action(() =>
                                            {
                                                provisionManager.ProvisionMessage(agentName, agentPortNumber, this.FarmType);
                                                this.progressBar.Visibility = Visibility.Hidden;
                                            }));

                                            // Example: SP01 stored on port 1000 and entered with
                                            // 2000 ends with the agent row and every Favourites
                                            // row whose AgentName is SP01 holding "2000". Both
                                            // changes are committed by the single SaveChanges.
                                            var agent = db.ProvisionAgents.Where(m => m.ServerName == agentName).AsEnumerable().FirstOrDefault();
                                            agent.Port = agentPortNumber;

                                            var list3 = from m in db.Favourites where m.AgentName == agentName select m;
                                            foreach (Favourites fav in list3)
                                            {
                                                fav.PortNo = agentPortNumber;
                                            }
                                            db.SaveChanges();

                                            // Here only a SelectAgent caller closes the dialog;
                                            // for other callers it stays open with the progress
                                            // bar hidden.
                                            if (this.viewAgent != null)
                                            {
                                                await this.Dispatcher.BeginInvoke(new Action(() =>
                                                {
                                                    this.DialogResult = true;
                                                    this.Close();
                                                }));
                                            }
                                        }
                                        else
                                        {
                                            await this.Dispatcher.BeginInvoke(new Action(() =>
                                            {
                                                this.txtMessage.Visibility = Visibility.Visible;
                                                this.txtMessage.Text = "Dockit SharePoint Manager Service is not installed or configured properly in the target SharePoint Server.";
                                                this.progressBar.Visibility = Visibility.Hidden;
                                            }));
                                        }
                                    }
                                    catch (System.Exception ex)
                                    {
                                        // An exception from the probe or the save is logged and
                                        // reported with the same service message, and OK is
                                        // enabled again.
                                        this.Dispatcher.BeginInvoke(new Action(() =>
                                        {
                                            this.txtMessage.Visibility = Visibility.Visible;
                                            this.txtMessage.Text = "Dockit SharePoint Manager Service is not installed or configured properly in the target SharePoint Server.";
                                            this.progressBar.Visibility = Visibility.Hidden;
                                            this.btnOk.IsEnabled = true;
                                        }));
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("RegisterAgent", "btnOk_Click()", ex.Message);
                                    }
                                }
                                else if (list.Count > 0)
                                {
                                    await this.Dispatcher.BeginInvoke(new Action(() =>
                                    {
                                        this.txtMessage.Visibility = Visibility.Visible;
                                        this.txtMessage.Text = "Dockit SharePoint Manager Service is already configured.";
                                        this.progressBar.Visibility = Visibility.Hidden;
                                    }));
                                }
                            }
                        }
                    }
                    catch (System.Exception ex)
                    {
                        // Catches anything else thrown in the worker, including failures of the
                        // database queries, shows the service message and logs the exception text.
                        this.Dispatcher.BeginInvoke(new System.Action(() =>
                        {
                            this.txtMessage.Visibility = Visibility.Visible;
                            this.txtMessage.Text = "Dockit SharePoint Manager Service is not installed or configured properly in the target SharePoint Server.";
                            this.progressBar.Visibility = Visibility.Hidden;
                            this.btnOk.IsEnabled = true;
                        }));

                        ErrorLog.ActiveErrorLogWriter.WriteToLog("RegisterAgent", "btnOk_Click()", ex.Message);
                    }
                });
            }

            // Runs after the background work on every path that reached it; the early returns
            // above reset the cursor themselves.
            await this.Dispatcher.BeginInvoke(new Action(() =>
            {
                this.Cursor = Cursors.Arrow;
            }));
        }


        /// <summary>
        /// Method written to add the agent details to the agent collection of the home window.
        /// </summary>
        /// <param name="agentName">Agent/Server name.</param>
        /// <param name="agentPortNumber">Port number assigned to the agent service</param>
        private void AddAgent(string agentName, string agentPortNumber)
        {
            // Builds the new entry in a "Connecting..." state, with only the loading indicator
            // visible. Its farm type name and colour come from the selected FarmTypeClass, for
            // example index 1 gives "Production" and "#C8FF8A". The code expects the main window
            // to be a Home and the selected item to be a FarmTypeClass.
            Home home = Application.Current.MainWindow as Home;
            var farmType = this.cmbFarmType.SelectedItem as FarmTypeClass;
            AgentViewModel agent = new AgentViewModel();
            agent.AgentName = agentName;
            agent.Port = agentPortNumber;
            agent.FarmType = farmType.FarmType;
            agent.Color = farmType.Color;
            agent.AgentStatus = "Connecting...";
            agent.ConnectedVisibility = Visibility.Collapsed;
            agent.DisconnectedVisibility = Visibility.Collapsed;
            agent.LoadingVisibility = Visibility.Visible;
            agent.Image = "Visible";
            home.HomeViewModel.AgentCollection.Add(agent);
            // For a SelectAgent caller, hides the replica label and static details and shows the
            // detail panel with its progress bar.
            if (this.viewAgent != null)
            {
                this.viewAgent.replicaLbl.Visibility = Visibility.Collapsed;
                this.viewAgent.verticalStackDetailPanel.Visibility = Visibility.Visible;
                this.viewAgent.AgentReplicaProgressBar.Visibility = Visibility.Visible;
                this.viewAgent.staticDetailsLabel.Visibility = Visibility.Collapsed;
            }

        }


        /// <summary>
        /// Method written to validate the details entered for server name and port number
        /// </summary>
        /// <returns></returns>
        private bool ValidateDetails()
        {
            // Checks the server first, then the port, and stops at the first blank one with its
            // message. The port is only checked for being non-blank; the port box handlers limit
            // its characters. Any exception returns false without a message.
            try
            {
                if (this.txtServerName.Text.Trim() == "")
                {
                    this.txtMessage.Visibility = Visibility.Visible;
                    this.txtMessage.Text = "Front End or Application Server name is blank or invalid.";
                    this.progressBar.Visibility = Visibility.Hidden;
                    return false;
                }
                if (this.txtPortNumber.Text.Trim() == "")
                {
                    this.txtMessage.Visibility = Visibility.Visible;
                    this.txtMessage.Text = "TCP Port Number is blank or invalid.";
                    this.progressBar.Visibility = Visibility.Hidden;
                    return false;
                }
                if (this.cmbFarmType.SelectedIndex == 0)
                {
                    this.cmbFarmType.SelectedIndex = 1;
                }

                return true;
            }
            catch (System.Exception)
            {
                return false;
            }
        }



        /// <summary>
        /// Method written to get the reference of the agent connect window.
        /// </summary>
        /// <returns>Returns the UCAgentConnect window instance reference.</returns>
        private AgentConnect GetAgentConnectWindowObject()
        {
            // Scans the main window's action tabs; if several are tagged ConnectAgent, the last
            // one wins. With none, tbItem stays a new empty TabItem, so the result is null. A Tag
            // that is not an ActionType makes the unboxing cast throw.
            MainWindow mainWindow = (MainWindow)Application.Current.MainWindow;
            TabItem tbItem = new TabItem();
            foreach (TabItem tb in mainWindow.tabControlActionPanels.Items)
            {

                if (tb.Tag != null && (ActionType)tb.Tag == ActionType.ConnectAgent)
                {
                    tbItem = tb;
                }
            }
            AgentConnect conn = tbItem.Content as AgentConnect;
            return conn;
        }

        private void PopProfileCombo()
        {
            try
            {
                // Every profile name from ProfileManager becomes a SelectedUser shown through its
                // Name. With no profiles, the list holds one entry with an empty name and the
                // password box is cleared.
                List<CredManagerUsers> credUsrs = new List<CredManagerUsers>();
                List<SelectedUser> suser = new List<SelectedUser>();

                ProfileManager pfManager = new ProfileManager();
                var profiles = pfManager.GetProfiles();

                SelectedUser su;
                SelectedUser us;
                if (profiles.Length != 0)
                {
                    foreach (var profile in profiles.ToList())
                    {
                        su = new SelectedUser();
                        su.Name = profile;
                        suser.Add(su);
                    }
                    this.cmbUserName.ItemsSource = suser;
                    this.cmbUserName.DisplayMemberPath = "Name";
                    this.cmbUserName.Items.Refresh();
                }
                else
                {
                    us = new SelectedUser();
                    us.Name = this.cmbUserName.Text;
                    suser.Remove(us);
                    us.Name = "";
                    suser.Add(us);
                    this.cmbUserName.ItemsSource = suser;
                    this.cmbUserName.DisplayMemberPath = "Name";
                    this.txtPassword.Password = null;
                    this.cmbUserName.Items.Refresh();
                }
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Register Agent", "getProfiles()", ex.Message);
            }
        }


        /// <summary>
        /// Method to bind current logged in user to the username field
        /// </summary>
        private void currentLoggedUser()
        {
            // Called from the Loaded handler after PopProfileCombo, so the current Windows account
            // overwrites the combo text and a fixed literal replaces the password that the
            // empty-profile branch cleared.
            try
            {
                // Getting the current logged in Windows user name
                string sUserName = WindowsIdentity.GetCurrent().Name;
                // Displaying the same in the username field
                this.cmbUserName.Text = sUserName;
                this.txtPassword.Password = "StoredCredentials";
                this.cmbUserName.Items.Refresh();
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RegisiterAgent", "currentLoggedUser()", ex.Message);
            }
        }
        /// <summary>
        /// Cancel Button Click event. This will close the window, without any processing
        /// </summary>
        /// <param name="sender">sender object</param>
        /// <param name="e">Event Arguments</param>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            // Closes with a false result and does no other work.
            this.DialogResult = false;
            this.Close();
        }

        private void RegisterAgent_Loaded(object sender, RoutedEventArgs e)
        {
            // PopProfileCombo must run before currentLoggedUser, or the account name and password
            // it sets would be overwritten. LoadFarmType then attaches the farm type list, and
            // focus moves to the server name.
            this.PopProfileCombo();
            this.cmbFarmType.SelectedIndex = 1;
            this.currentLoggedUser();
            this.LoadFarmType();
            this.txtServerName.Focus();
        }

        /// <summary>
        /// Method written to get the register agent windows farm type.
        /// </summary>
        public void LoadFarmType()
        {
            try
            {
                // Index 0 is the "[Select Farm Type]" placeholder. btnOk_Click and ValidateDetails
                // replace it with index 1 (Production), so AddAgent never receives it. The colour
                // of each entry is copied onto the agent tile by AddAgent.
                this.farmType = new List<FarmTypeClass>();
                FarmTypeClass farm = new FarmTypeClass();
                farm.FarmType = "[Select Farm Type]";
                farm.Color = "#FFFFFF";
                this.farmType.Add(farm);
                FarmTypeClass farm1 = new FarmTypeClass();
                farm1.FarmType = "Production";
                farm1.Color = "#C8FF8A";
                this.farmType.Add(farm1);
                FarmTypeClass farm2 = new FarmTypeClass();
                farm2.FarmType = "UAT";
                farm2.Color = "#FFAC91";
                this.farmType.Add(farm2);
                FarmTypeClass farm3 = new FarmTypeClass();
                farm3.FarmType = "Development";
                farm3.Color = "#FF8F3E";
                this.farmType.Add(farm3);
                FarmTypeClass farm4 = new FarmTypeClass();
                farm4.FarmType = "Test";
                farm4.Color = "#739BFF";
                this.farmType.Add(farm4);
                FarmTypeClass farm5 = new FarmTypeClass();
                farm5.FarmType = "QA";
                farm5.Color = "#3EECFF";
                this.farmType.Add(farm5);

                this.cmbFarmType.ItemsSource = this.farmType;
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RegisterAgent", "LoadFarmType()", ex.Message);
            }
        }

        private void DockPanel_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Lets the user drag the window by this panel.
            this.DragMove();
        }

        private async void Border_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Opens or closes the drop-down of the ComboBox whose template contains the clicked
            // Border; clicks from any other sender are ignored. The toggle is queued on the
            // dispatcher, and any exception is logged.
            await this.Dispatcher.BeginInvoke(new Action(() => 
                {
                    try
                    {
                        if (sender is Border && ((Border)sender).TemplatedParent is ComboBox)
                        {
                            ComboBox cb = (ComboBox)((Border)sender).TemplatedParent;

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
                    catch (System.Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("RegisterAgent", "contentPresentor_MouseLeftButtonDown()", ex.Message);
                    }
                })
            ); 
        }

        private void txtPort_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            try
            {
                // Marks any typed input containing a non-digit as handled, so it is not inserted:
                // "8a" is blocked and "80" passes. Pasting does not raise this event, which is why
                // the paste rollback exists.
                Regex regex = new Regex("[^0-9]+");
                e.Handled = regex.IsMatch(e.Text);
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Register Agent", "PortTextBox_PreviewTextInput", ex.Message);
            }
        }

        /// <summary>
        /// Enter from the farm type combo or the password box starts the same handler after
        /// disabling OK first, and is ignored while OK is disabled.
        /// </summary>
        private async void comboBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return && this.btnOk.IsEnabled)
            {
                this.btnOk.IsEnabled = false;
                await this.btnOk_Click();
            }
        }

        private void HelpButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Window window = Application.Current.MainWindow;
                // Looks for the help file next to the running executable and opens the farm
                // configuration topic; when the file is missing, nothing happens.
                string helpFilePath = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "Dockit SharePoint Manager.chm");

                if (System.IO.File.Exists(helpFilePath))
                {
                    System.Windows.Forms.Help.ShowHelp(null, helpFilePath, "/configuration/farm-configure.htm");
                }
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RegisterAgent", "HelpButton_Click()", ex.Message);
            }


        }

        private void LaunchGiveFeedback(object sender, MouseButtonEventArgs e)
        {
            Window window = Application.Current.MainWindow;
            // Opens a different topic of the same help file; it has no exception handling, unlike
            // HelpButton_Click.
            string helpFilePath = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "Dockit SharePoint Manager.chm");

            if (System.IO.File.Exists(helpFilePath))
            {
                System.Windows.Forms.Help.ShowHelp(null, helpFilePath, "/configuration/agent-configuration.htm");
            }
        }

        private async void txtPassword_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Enter acts like OK only while OK is enabled, so repeated presses during a run
                // are ignored; exceptions from the run are logged.
                if (e.Key == Key.Return && this.btnOk.IsEnabled)
                {
                    this.btnOk.IsEnabled = false;
                    await this.btnOk_Click();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RegisterAgent", "PortTextBox_KeyDown()", ex.Message);
            }
        }

        bool IsNumeric(string text)
        {
            int num;
            // Uses Int32.TryParse with its default rules: "" and "99999999999" (overflow) give
            // false, while "-5" and " 80 " give true.
            if (Int32.TryParse(text, out num))
            {
                return true;
            }
            return false;
        }

        private void txtPort_TouchUp(object sender, KeyEventArgs e)
        {
            // Hides any earlier message when a key event reaches the port box.
            this.txtMessage.Visibility = Visibility.Hidden;
        }

        private void PortTextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Any key in the port box clears the message. Only Ctrl+V with no other modifier
                // arms the paste check, so Ctrl+Shift+V does not.
                this.txtMessage.Visibility = Visibility.Hidden;

                if (e.Key == Key.V && Keyboard.Modifiers == ModifierKeys.Control)
                {
                    this.previousPasteText = this.txtPortNumber.Text;
                    this.hasCut = true;

                }

            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RegisterAgent", "PortTextBox_PreviewKeyDown", ex.Message);
            }
        }

        private void txtPort_PreviewTextInput_1(object sender, TextCompositionEventArgs e)
        {

        }

        private void PortTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                // Checks the first change after arming once and then disarms. Example: "80" plus a
                // pasted "abc" gives "80abc", which fails IsNumeric and is set back to "80".
                // Setting Text runs this handler again while it is still armed, but the restored
                // "80" passes.
                if (this.hasCut)
                {
                    if (!this.IsNumeric(this.txtPortNumber.Text))
                    {
                        this.txtPortNumber.Text = this.previousPasteText;
                        e.Handled = true;
                    }
                    this.hasCut = false;
                }
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RegisterAgent", "PortTextBox_TextChanged", ex.Message);
            }
        }

        private void PortTextBox_PreviewMouseRightButtonDown_1(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // A right-click can lead to a paste from the context menu, which skips the key
                // handler, so the port text is saved and the next change is checked, even if that
                // change is typed.
                this.previousPasteText = this.txtPortNumber.Text;
                this.hasCut = true;

            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RegisterAgent", "PortTextBox_PreviewMouseRightButtonDown", ex.Message);
            }
        }
    }
}
