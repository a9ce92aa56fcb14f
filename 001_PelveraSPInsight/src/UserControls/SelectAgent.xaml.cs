using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.ProcessManagement;
using System.Collections.ObjectModel;
using Pelvera.SPInsight.Models;
using System.Data.SqlClient;
using System.DirectoryServices;



using Pelvera.Windows.Application.Logging;
using System.Windows.Data;
namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for SelectAgent.xaml
    /// </summary>
    public partial class SelectAgent : Page, IDisposable
    {
        TakeSnapShot _takeSnapshotInstance;
        private Pelvera.SPInsight.Pages.Connect _connect;
        private ITaskRunner _taskRunner;
        private TaskRunnerStatusUpdateEventSource _eventSource;
        private IActions _uiSharepointActions = null;
        internal Pages.WelcomePage _welcomepage;
        internal Home _home;
        internal Dialogs.CommonSettings settingsDailogue;
        internal List<Core.ContextInfo> cInfo;
        internal List<Core.WebApplicationModel> _webApplicationModel;
        Core.Models.AgentSettings Asettings;
        internal bool _isLoaded;
        internal ObservableCollection<Core.SQLSettingsViewModel> _sqlserverSettings;
        internal Dialogs.RegisterAgent _registerAgent;

        /// <summary>
        /// setting the FavouriteRecordPerPage property
        /// </summary>
        public int FavouriteRecordPerPage
        {
            // The value is kept in a dependency property so that a change to it runs
            // OnRecordPerPageChanged.
            get { return (int)GetValue(RecordPerPageProperty); }
            set { SetValue(RecordPerPageProperty, value); }
        }

        /// <summary>
        /// Method to operate after changing the Favourite Record Per Page
        /// </summary>
        /// <param name="d"></param>
        /// <param name="e"></param>
        private static void OnRecordPerPageChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // UpdateRecordPageProperty runs before the view refresh, so the page count and paging
            // buttons already match the new page size when the list redraws.
            SelectAgent FAgent = (SelectAgent)d;
            FAgent.UpdateRecordPageProperty();
            FAgent.agrListView.View.Refresh();
        }

        /// <summary>
        /// setting the FavouriteWebRecordPerPage property
        /// </summary>
        public int FavouriteWebRecordPerPage
        {
            // The value is kept in a dependency property so that a change to it runs
            // OnWebRecordPerPageChanged.
            get { return (int)GetValue(WebRecordPerPageProperty); }
            set { SetValue(WebRecordPerPageProperty, value); }
        }

        /// <summary>
        /// Method to operate after changing the Favourite WebApp Record Per Page
        /// </summary>
        /// <param name="d"></param>
        /// <param name="e"></param>
        private static void OnWebRecordPerPageChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // The web application paging values are recomputed before the favourite web
            // application view is refreshed, in the same order as for agents.
            SelectAgent FAgent = (SelectAgent)d;
            FAgent.LoadFavouriteFarmPager();
            FAgent.Webappprovider.View.Refresh();
        }

        internal System.Windows.Controls.Primitives.Popup SwitchPopUp { get; set; }
        #region  Members

        /// <summary>
        /// Favorite WebApplication list source
        /// </summary>
        internal CollectionViewSource Webappprovider = new CollectionViewSource();

        /// <summary>
        /// Favorite Agents list source
        /// </summary>
        internal CollectionViewSource agrListView = new CollectionViewSource();

        /// <summary>
        /// Favourite Agents current page index
        /// </summary>
        private int PageIndex = 0;

        private int RecordPerPage = 2;

        /// <summary>
        /// Favourite Agents Total Records
        /// </summary>
        private int TotalRecords = 107;

        /// <summary>
        /// Favourite WebApplication current page index
        /// </summary>
        private int WebPageIndex = 0;

        private int WebRecordPerPage = 2;

        /// <summary>
        /// Favourite WebApplication Total Records
        /// </summary>
        private int WebTotalRecords = 107;

        /// <summary>
        /// Favourite Agents Total Pages
        /// </summary>
        private int pages = 0;

        /// <summary>
        /// Favourite WebApplication Total Pages
        /// </summary>
        private int Webpages = 0;

        internal bool _isPermissionRequirementSatisfied = false;

        internal List<ListItemInfo> _listItems = new List<ListItemInfo>();
        #endregion

        /// <summary>
        /// Each page built for a Connect host creates its own task runner and subscribes to its
        /// AgentLoad and IISSettingsLoad events, so agent replies are handled by this instance.
        /// </summary>
        public SelectAgent(Pelvera.SPInsight.Pages.Connect connect)
        {
            InitializeComponent();
            _connect = connect;
            _home = System.Windows.Application.Current.MainWindow as Home;
            _taskRunner = new TaskRunnerCore();
            _eventSource = _taskRunner.TaskRunnerEventSource;
            _eventSource.AgentLoad += new Pelvera.SPInsight.Core.AgentLoadEventHandler(_eventSource_AgentLoad);
            _eventSource.IISSettingsLoad += new Pelvera.SPInsight.Core.IISSettingsEventHandler(_eventSource_IISSettingsLoad);
        }
    
        private void AgentListBoxItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // When hosted by a Connect page, a double click only switches that page's agent
                // tab to index 1. Otherwise the selected agent opens its web application page.
                if (_connect != null)
                {
                    _connect.AgentTab.SelectedIndex = 1;
                }
                else
                {
                    AgentViewModel agentDetails = agentsList.SelectedItem as AgentViewModel;
                    LoadWebapplicationPage(agentDetails);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "AgentListBoxItem_MouseDoubleClick", ex.Message);
            }
        }
        /// <summary>
        /// Handling DoubleClick event of webapplication List
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void WebApplicationFavoriteItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // A double click with no WebApplicationModel selected does nothing.
                WebApplicationModel webApp = ListOfWebApplications.SelectedItem as WebApplicationModel;
                if (webApp != null)
                {
                    FavouriteSiteCollection(webApp);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "WebApplicationFavoriteItem_MouseDoubleClick", ex.Message);
            }
        }
        /// <summary>
        /// Handling DoubleClick event for Site Collection List
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SiteCollectionFavoriteItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                ContextInfo Cinfo = ListOfSitecollections.SelectedItem as ContextInfo;
                // The browse panel is hidden and the data frame shown before the ConnectAgent page
                // is created for the selected site collection.
                _welcomepage.browseNavigationPanel.Visibility = Visibility.Collapsed;
                _welcomepage.dataNavigationPageFrame.Visibility = Visibility.Visible;
                _welcomepage._dataNavigationPage = new Pages.ConnectAgent(_welcomepage, Pages.ApplicationMode.NormalMode, Cinfo);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "SiteCollectionFavoriteItem_MouseDoubleClick", ex.Message);
            }
        }

        /// <summary>
        /// Favorite agent provider
        /// </summary>
        /// <returns></returns>
        private async Task LoadFavoriteAgentProviderWithoutSettings()
        {
            if (_connect != null)
            {
            }
        }

        private void Item_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {

        }

        /// <summary>
        /// This constructor creates no task runner; RefreshTaskRunnerCoreInstances is what creates
        /// one and subscribes to its events. Loading waits for the page's Loaded event.
        /// </summary>
        public SelectAgent(Pages.WelcomePage welcomePage)
        {
            InitializeComponent();
            _welcomepage = welcomePage;
            this.Loaded += new RoutedEventHandler(SelectAgent_Loaded);
        }

        /// <summary>
        /// Replaces the task runner and its event source, and subscribes this page to the new
        /// source's AgentLoad and IISSettingsLoad events.
        /// </summary>
        public void RefreshTaskRunnerCoreInstances()
        {
            _taskRunner = new TaskRunnerCore();
            _eventSource = _taskRunner.TaskRunnerEventSource;
            _eventSource.AgentLoad += new Pelvera.SPInsight.Core.AgentLoadEventHandler(_eventSource_AgentLoad);
            _eventSource.IISSettingsLoad += new Pelvera.SPInsight.Core.IISSettingsEventHandler(_eventSource_IISSettingsLoad);
        }

        /// <summary>
        ///  Function to Load Sql server Settings
        /// </summary>
        /// <param name="isSettingsNeeded"></param>
        public void LoadSqlServerDetails(bool isSettingsNeeded)
        {
            try
            {
                // The file path is set before CreateInstance so that the settings are read from
                // the task manager's config folder.
                ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
                ConfigurationSettings Settings = ConfigurationSettings.CreateInstance(false);
                #region Sql server connected

                // A null Settings means no SQL Server has been configured, so the page shows the
                // "no SQL server" panel.
                if (Settings != null)
                {
                    // check whether list is already added or not 
                    if (_sqlserverSettings == null)
                        _sqlserverSettings = new ObservableCollection<SQLSettingsViewModel>();
                    // The list holds one entry per configured server. If it already has entries,
                    // the entry with the configured server name, or else the first entry, is
                    // updated in place instead of adding a duplicate.
                    if (_sqlserverSettings.Count > 0)
                    {
                        var y = _sqlserverSettings.Where(m => m.ServerName == Settings.SourceSQL.ServerName).FirstOrDefault() ?? _sqlserverSettings.First();
                        string authentication = Settings.SourceSQL.AuthenticationMode;
                        string servername = Settings.SourceSQL.ServerName;
                        string dataBaseName = Settings.SourceSQL.DatabaseName;
                        y.ServerName = servername;
                        y.DataBaseName = dataBaseName;
                        y.AuthenticationType = authentication;
                        // An empty stored user name shows the current Windows user, since the
                        // connection then uses that identity.
                        if (Settings.SourceSQL.Username != "")
                        { y.UserName = Settings.SourceSQL.Username; }
                        else { y.UserName = System.Environment.UserName; }

                    }
                    else // Add latest sql server data to list and set itemsource of listbox to list
                    {
                        SQLSettingsViewModel sqlserver = new SQLSettingsViewModel();
                        string authentication = Settings.SourceSQL.AuthenticationMode;
                        string servername = Settings.SourceSQL.ServerName;
                        string dataBaseName = Settings.SourceSQL.DatabaseName;
                        sqlserver.ServerName = servername;
                        sqlserver.DataBaseName = dataBaseName;
                        sqlserver.AuthenticationType = authentication;
                        if (Settings.SourceSQL.Username != "")
                        {
                            sqlserver.UserName = Settings.SourceSQL.Username;
                        }
                        else
                        {
                            sqlserver.UserName = System.Environment.UserName;
                        }

                        _sqlserverSettings.Add(sqlserver);

                    }
                    // ItemsSource is bound only once. Later calls change the same
                    // ObservableCollection, and the list box follows those changes.
                    if (lst_server.ItemsSource == null)
                    {
                        lst_server.ItemsSource = _sqlserverSettings;
                    }
                    grd_NoSQLServer.Visibility = Visibility.Collapsed;
                    grd_NoSQLServer1.Visibility = Visibility.Visible;
                    lst_server.Visibility = Visibility.Visible;
                    addsqlserverbutton.Visibility = Visibility.Collapsed;
                }
                #endregion
                #region Sql server is not connected
                else
                {

                    lst_server.Visibility = Visibility.Collapsed;
                    grd_NoSQLServer1.Visibility = Visibility.Collapsed;
                    grd_NoSQLServer.Visibility = Visibility.Visible;
                    sqlServerExpander.IsExpanded = true;
                    sqlServersProgressBar.Visibility = System.Windows.Visibility.Collapsed;
                    addsqlserverbutton.Visibility = Visibility.Visible;
                    // The SQL settings dialog opens modally, owned by the main window, only when
                    // the caller asks for it. Otherwise the page just shows the prompt panel.
                    if (isSettingsNeeded)
                    {
                        Home hme = System.Windows.Application.Current.MainWindow as Home;
                        Pelvera.SPInsight.Dialogs.SQLSettings sqlSetting = new Dialogs.SQLSettings(false, this) { Owner = hme };
                        sqlSetting.Activate();
                        sqlSetting.ShowDialog();
                    }
                }
                #endregion
            }
            catch (Exception exs)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "LoadSqlserverSettings", exs.Message);
            }
        }

        /// <summary>
        /// Agent settings are loaded and the list is requested before this instance's task runner
        /// exists. Both load calls are started without waiting for them to finish.
        /// </summary>
        public SelectAgent()
        {
            try
            {
                InitializeComponent();
                LoadAgentDetails();
                LoadConnectedAgents(false, false);
                _taskRunner = new TaskRunnerCore();
                _eventSource = _taskRunner.TaskRunnerEventSource;
                _eventSource.AgentLoad += new Pelvera.SPInsight.Core.AgentLoadEventHandler(_eventSource_AgentLoad);
                _eventSource.IISSettingsLoad += new Pelvera.SPInsight.Core.IISSettingsEventHandler(_eventSource_IISSettingsLoad);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "select Agent", ex.Message);
            }
        }
        #region AgentLoadevent
        /// <summary>
        /// eventsource handles the "AgentLoad" event to do appropriate actions 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public async void _eventSource_AgentLoad(object sender, Pelvera.SPInsight.Core.AgentLoadEventArgs e)
        {
            try
            {
                string selectedagentname = null;
                // selectedagentname stays null unless the reported agent is "Connected", and it is
                // passed to the status refresh below in either case.
                if (e.reportedAgent != null)
                {
                    switch (e.reportedAgent.AgentStatus)
                    {
                        case "Connected":
                            // The shared agent in AgentManager takes the reported values, and the
                            // Connect page's user name and SQL server labels are set in the same
                            // assignments.
                            _home.AgentManager.agent.AgentStatus = e.reportedAgent.AgentStatus;
                            _connect.UserName.Content = _home.AgentManager.agent.AgentName = e.reportedAgent.AgentName;
                            _connect.SQLServerText.Text = _home.AgentManager.agent.SQLServerInstance = e.reportedAgent.SQLServerInstance;
                            // The profile context switch is awaited before the remaining agent
                            // fields are copied.
                            await ProfileManager.SwitchContext(e.reportedAgent.ContextInfo);
                            _home.AgentManager.agent.CentralAdminUrl = e.reportedAgent.CentralAdminUrl;
                            _home.AgentManager.agent.FarmType = e.reportedAgent.FarmType;
                            _home.AgentManager.agent.LicenseType = e.reportedAgent.LicenseType;
                            _home.AgentManager.agent.Color = e.reportedAgent.Color;
                            _home.AgentManager.agent.AgentId = e.reportedAgent.AgentId;
                            _home.AgentManager.agent.AgentName = e.reportedAgent.AgentName;
                            _home.AgentManager.agent.AgentStatus = e.reportedAgent.AgentStatus;
                            _home.AgentManager.agent.CentralAdminUrl = e.reportedAgent.CentralAdminUrl;
                            _home.AgentManager.agent.Color = e.reportedAgent.Color;
                            _home.AgentManager.agent.FarmId = e.reportedAgent.FarmId;
                            _home.AgentManager.agent.FarmType = e.reportedAgent.FarmType;
                            _home.AgentManager.agent.Image = e.reportedAgent.Image;
                            _home.AgentManager.agent.LicenseType = e.reportedAgent.LicenseType;
                            _home.AgentManager.agent.Port = e.reportedAgent.Port;
                            _home.AgentManager.agent.SharePointVersion = e.reportedAgent.SharePointVersion;
                            _home.AgentManager.agent.Tag = e.reportedAgent.Tag;
                            _home.AgentManager.agent.Type = e.reportedAgent.Type;
                            _home.AgentManager.agent.SQLServerInstance = e.reportedAgent.SQLServerInstance;
                            _home.AgentManager.agent.SettingsProgress = e.reportedAgent.SettingsProgress;
                            selectedagentname = _home.AgentManager.agent.AgentName;
                            break;
                        // The exact spelling "UnKnown" is matched here. Such an agent keeps only
                        // its status, name, SQL instance and progress, its extended properties are
                        // reset to an empty dictionary, and going to its context is turned off
                        // before the help dialog opens.
                        case "UnKnown":

                            _home.AgentManager.agent.AgentStatus = e.reportedAgent.AgentStatus;
                            _connect.UserName.Content = _home.AgentManager.agent.AgentName = e.reportedAgent.AgentName;
                            _connect.SQLServerText.Text = _home.AgentManager.agent.SQLServerInstance = e.reportedAgent.SQLServerInstance;
                            _home.AgentManager.agent.SettingsProgress = e.reportedAgent.SettingsProgress;
                            _home.AgentManager.agent.CurrentAgent.ExtendedProperties = new Dictionary<string, object>();
                            _connect.IsGoToContext = false;
                            // The message names the event the agent reported so that the user
                            // knows what to fix before reconnecting.
                            string DisplayText = "Agent currently has this '" + e.reportedAgent.eventname + "' occured. Please Wake up the Agent and try connecting again.";
                            Dialogs.CommonSettings dailogWindow = new Dialogs.CommonSettings(_connect, "Settings Help", DisplayText);

                            Window window = System.Windows.Application.Current.MainWindow;
                            dailogWindow.Owner = window;
                            // ShowDialog blocks this handler until the user closes the help
                            // dialog, so the status refresh below waits for it.
                            dailogWindow.ShowDialog();
                            break;
                        // Any other status only turns off going to the context.
                        default:
                            _connect.IsGoToContext = false;
                            break;

                    }
                }
                // The agent the callback stored after provisioning or re-provisioning joins the agent list.
                if (e.Agent != null && e.Agent.ServerName != null)
                {
                    AddProvisionAgentToViewer(e.Agent);
                }
                await RefreshRegisteredAgentStatus(selectedagentname);

                // When the cache agent database is installed, the agent tab gets a new
                // SelectAgent, which builds its own task runner and subscriptions. Otherwise the
                // SQL settings window is shown modally, with no owner.
                if (_connect != null && _connect.FIinstallStatus.CacheAgentDBinstalled)
                {
                    SelectAgent selAgent = new SelectAgent(_connect);
                    _connect.agentPage.Content = selAgent;
                }
                else
                {
                    Dialogs.SQLSettings sql = new Dialogs.SQLSettings();
                    sql.Owner = null;
                    sql.Visibility = Visibility.Collapsed;
                    sql.Activate();
                    sql.ShowDialog();
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "_eventSource_AgentLoad", ex.Message);
            }
        }
        #endregion AgentLoadevent

        /// <summary>
        /// Used from the snapshot flow. This constructor creates no task runner or event
        /// subscriptions.
        /// </summary>
        public SelectAgent(TakeSnapShot takeSnapshot)
        {
            try
            {
                InitializeComponent();

                _takeSnapshotInstance = takeSnapshot;
                LoadConnectedAgents(false, false);

            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Select Agent", "SelectAgent", ex.Message);
            }
        }

        #region Contected agent List functionability
        /// <summary>
        /// Triggers when ConnectButton got clicked. This function will open up register Agent page.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ConnectButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {

                // The register dialog is owned by the main window only when that window is a Home.
                Pelvera.SPInsight.Dialogs.RegisterAgent rg = new Dialogs.RegisterAgent(this);
                if (_home != null) { rg.Owner = _home; }
                rg.Activate();
                rg.ShowDialog();
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "ConnectButton_Click", ex.Message);
            }
        }

#if OTHER_VERSION_AGENT_MODEL // another version's agent model (a string SettingsProgress, AgentSettings.LoadAll, ColorsList, ProvisionAgent.agentName/agentStatus/farmId/type, ITaskRunner.RequestAgentLoad); the built overload is SelectAgent.ConnectedAgents'
        /// <summary>
        /// The parameters are optional and default to false.
        /// </summary>
        public void LoadConnectedAgents(bool IsExpandNeed = false, bool IsClearNeeded = false)
        {
            // Settings load on a worker thread. All changes to controls are sent through the
            // dispatcher because WPF controls may only be touched on their own thread.
            Task.Run(async () =>
            {
                await LoadAgentDetails();
                agentsList.Dispatcher.InvokeAsync(async () =>
               {
                   ObservableCollection<AgentViewModel> agentdata = new ObservableCollection<AgentViewModel>();

                   if (Asettings != null && Asettings.contextList != null && Asettings.contextList.Count > 0)
                   {
                       // Every stored agent whose SettingsProgress is not "CompletedProgress" is
                       // asked to load with the status "Connecting.."; its reply comes back
                       // through the AgentLoad event. ToList iterates a copy, so the stored list
                       // can change without breaking this loop.
                       Asettings.contextList.ToList().ForEach(a => { if (a.SettingsProgress != "CompletedProgress") { Pelvera.SPInsight.Core.Models.DataModels.ProvisionAgent pagent = new Pelvera.SPInsight.Core.Models.DataModels.ProvisionAgent { agentName = a.AgentName, agentStatus = "Connecting..", farmId = a.FarmId, CentralAdminUrl = a.CentralAdminUrl, type = AgentType.Remote }; _taskRunner.RequestAgentLoad(pagent); } });

                       AgentsCount.Text = "AGENTS (" + Asettings.contextList.Count + ")";

                       // The displayed agents come from AgentSettings.LoadAll. The stored context
                       // list only adds SQL and count details to them.
                       ObservableCollection<AgentViewModel> cList = SPInsight.Core.Models.AgentSettings.LoadAll();
                       foreach (var model in cList)
                           model.IconColorString = ColorsList.ColorName.FirstOrDefault(n => n.FirstOrDefault().ContainsKey(model.Color)).FirstOrDefault().FirstOrDefault(a => a.Key == model.Color).Value;

                       foreach (var a in cList)
                       {
                           // Only connected agents take the SQL database, instance and site and
                           // web application counts, from stored entries matching both agent name
                           // and farm id.
                           if (a.AgentStatus.ToString() == "Connected")
                           {
                               Asettings.contextList.Where(m => m.AgentName == a.AgentName && m.FarmId == a.FarmId).ToList().ForEach(a_agent =>
                               {
                                   a.SqlDatabaseName = a_agent.SqlDatabaseName;
                                   a.SqlServerInstance = a_agent.SqlServerInstance;
                                   a.NoOfSiteCollections = a_agent.NoOfSiteCollections;
                                   a.NoOfWebApplications = a_agent.NoOfWebApplications;
                               });
                           }
                           agentdata.Add(a);
                       }

                       // The merged agents are written back to the stored settings before the list
                       // is bound.
                       UpdateAgentDetailstoXML(agentdata);
                       agentsList.ItemsSource = agentdata;
                   }
                   else
                   { AgentsCount.Text = "AGENTS (0)"; grd_noAgents.Visibility = Visibility.Visible; }
               });
            });
        }
#endif

        /// <summary>
        /// Updating agents
        /// </summary>
        /// <param name="agent"></param>
        private void UpdateAgentDetailstoXML(ObservableCollection<AgentViewModel> agent)
        {
            try
            {

                foreach (AgentViewModel agentdetails in agent)
                {
                    if (agentdetails.AgentStatus != "Not Connected")
                    {
                        var availableAgent = Asettings.contextList.Where(m => m.AgentName == agentdetails.AgentName && m.FarmId == agentdetails.FarmId).FirstOrDefault();
                        if (availableAgent != null)
                        {

                            availableAgent.AgentId = agentdetails.AgentId;
                            availableAgent.AgentName = agentdetails.AgentName;
                            availableAgent.AgentStatus = agentdetails.AgentStatus;
                            availableAgent.CentralAdminUrl = agentdetails.CentralAdminUrl;
                            availableAgent.Color = agentdetails.Color;
                            availableAgent.FarmId = agentdetails.FarmId;
                            availableAgent.FarmType = agentdetails.FarmType;
                            availableAgent.Image = agentdetails.Image;
                            availableAgent.LicenseType = agentdetails.LicenseType;
                            availableAgent.Port = agentdetails.Port;
                            availableAgent.SettingsProgress = agentdetails.SettingsProgress;
                            availableAgent.SharePointVersion = agentdetails.SharePointVersion;
                            availableAgent.Tag = agentdetails.Tag;
                            availableAgent.Type = agentdetails.Type;


                        }
                        else
                        {
                            Core.Models.AgentSettings.AgentSettingsClass newagent = new Core.Models.AgentSettings.AgentSettingsClass();
                            newagent.AgentId = agentdetails.AgentId;
                            newagent.AgentName = agentdetails.AgentName;
                            newagent.AgentStatus = agentdetails.AgentStatus;
                            newagent.CentralAdminUrl = agentdetails.CentralAdminUrl;
                            newagent.Color = agentdetails.Color;
                            newagent.FarmId = agentdetails.FarmId;
                            newagent.FarmType = agentdetails.FarmType;
                            newagent.Image = agentdetails.Image;
                            newagent.LicenseType = agentdetails.LicenseType;
                            newagent.Port = agentdetails.Port;
                            newagent.SettingsProgress = agentdetails.SettingsProgress;
                            newagent.SharePointVersion = agentdetails.SharePointVersion;
                            newagent.Tag = agentdetails.Tag;
                            newagent.Type = agentdetails.Type;

                            Asettings.contextList.Add(newagent);
                        }
                    }
                    // The settings are saved once per agent in the loop, including after agents
                    // that were skipped.
                    Asettings.Save();
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "UpdateAgentDetailstoXML", ex.Message);
            }


        }


        #endregion

        #region Favourite Agent List functionability

        /// <summary>
        /// ScrollViewer_PreviewMouseWheel for Agent list
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ScrollViewer_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            try
            {
                ScrollViewer sender1 = (ScrollViewer)sender;
                // Subtracting Delta makes a wheel turn away from the user scroll up. Marking the
                // event handled stops inner controls from also scrolling.
                sender1.ScrollToVerticalOffset(sender1.VerticalOffset - e.Delta);
                e.Handled = true;
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "ScrollViewer_PreviewMouseWheel", ex.Message);
            }
        }

        /// <summary>
        /// Group the FavoriteAgent List by Type
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>

        private void GroupByType_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                if (agentsList != null)
                {
                    if (agentsList.ItemsSource != null)
                    {
                        ComboBoxItem item = GroupByType.SelectedItem as ComboBoxItem;
                        if (item != null && item.Name != null)
                        {
                            // The selected ComboBoxItem's Name is used as the grouping property
                            // path, so each item name other than "All" must match an
                            // AgentViewModel property. "All" removes grouping.
                            if (item.Name != "All")
                            {
                                CollectionView FavoriteAgentsView = (CollectionView)CollectionViewSource.GetDefaultView(agentsList.ItemsSource);
                                PropertyGroupDescription GroupDis = new PropertyGroupDescription(item.Name);
                                // Existing groups are cleared first so that only one grouping
                                // applies at a time.
                                FavoriteAgentsView.GroupDescriptions.Clear();
                                FavoriteAgentsView.GroupDescriptions.Add(GroupDis);
                            }
                            else
                            {
                                CollectionView FavoriteAgentsView = (CollectionView)CollectionViewSource.GetDefaultView(agentsList.ItemsSource);
                                FavoriteAgentsView.GroupDescriptions.Clear();
                                agentsList.Items.Refresh();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "GroupByType_SelectionChanged", ex.Message);
            }

        }
        private void contentPresentor_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // Clicking the combo box's templated border toggles its dropdown open or closed.
                if (sender is Border)
                {
                    if ((((Border)sender).TemplatedParent) is ComboBox)
                    {
                        global::System.Windows.Controls.ComboBox SourceEnvironment = (((Border)sender).TemplatedParent as ComboBox);
                        if (SourceEnvironment.IsDropDownOpen)
                        {
                            SourceEnvironment.IsDropDownOpen = false;
                        }
                        else
                        {
                            SourceEnvironment.IsDropDownOpen = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "contentPresentor_MouseLeftButtonDown", ex.Message);
            }
        }
        #endregion


        private void contentPresentor_MouseLeftButtonDown_1(object sender, MouseButtonEventArgs e)
        {

        }

        private void FavoriteAgentItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // With a Connect host the double click only switches its tab, and returns before any
            // agent is read.
            if (_connect != null)
            {
                _connect.AgentTab.SelectedIndex = 1;
                return;
            }
            AgentViewModel agentDetails = agentsList.SelectedItem as AgentViewModel;
            LoadWebapplicationPage(agentDetails);
        }

        private void LoadWebapplicationPage(AgentViewModel agentDetails)
        {
            // Only agents whose status is exactly "Connected" open the web application page. Any
            // other status shows the connect panel instead.
            if (agentDetails.AgentStatus == "Connected")
            {
                ConnectPage.Visibility = Visibility.Collapsed;
                grd_SiteCollections.Visibility = Visibility.Collapsed;
                _welcomepage._selectWebApplication = new SelectWebApplication(_welcomepage, agentDetails);
                _welcomepage.agentPageFrame.Navigate(_welcomepage._selectWebApplication);
            }
            else
            {
                ConnectPage.Visibility = Visibility.Visible;
            }
        }

        

        /// <summary>
        /// Checks the sql password on the dispatcher thread
        /// </summary>
        /// <returns></returns>
        public async Task<bool> CheckPasswordForSqlWithSettingsLoad()
        {
            bool Result = false;
            // CheckPasswordForSql reads and writes on the dispatcher thread. Result is captured by
            // the lambda and read only after the awaited invoke finishes.
            await Dispatcher.InvokeAsync(() => { Result = CheckPasswordForSql();});
            return Result;
        }

        /// <summary>
        /// Check whether user is having a password for the sql user for which authentication is mixed
        /// </summary>
        public bool CheckPasswordForSql()
        {
            bool Result = false;
            try
            {
                ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
                ConfigurationSettings Settings = ConfigurationSettings.CreateInstance(false);
                // With no SQL settings, or when an exception is logged, the check returns false.
                if (Settings != null)
                {
                    // Windows authentication needs no stored password and returns true. Any other
                    // mode returns true only when a user name is set and a non-empty password is
                    // stored for it.
                    if (Settings.SourceSQL.AuthenticationMode != "Windows Authentication")
                    {
                        if (Settings.SourceSQL.Username != "")
                        {
                            string password = ProfileManagerBase.GetSqlPassword(Settings.SourceSQL.Username);
                            if (password == "")
                            {
                                Result = false;
                            }
                            else
                            {
                                Result = true;
                            }
                        }
                    }
                    else
                        Result = true;
                    
                }
                return Result;
            }
            catch(Exception ex) { Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "CheckPasswordForSql", ex.Message); return false;}
        }

        /// <summary>
        /// Recomputes the favourite agent page count from TotalRecords and FavouriteRecordPerPage
        /// and updates the paging labels and buttons.
        /// </summary>
        internal void UpdateRecordPageProperty()
        {
            // Integer division plus one extra page for any remainder rounds up. For example, 107
            // records at 2 per page give 53 full pages, remainder 1, so 54 pages. A
            // FavouriteRecordPerPage of zero throws DivideByZeroException here.
            pages = TotalRecords / FavouriteRecordPerPage;
            if (TotalRecords % FavouriteRecordPerPage != 0)
            {
                pages++;
            }
            // PageIndex is zero-based, so the label shows it as one-based.
            lbl_PageNumber.Content = PageIndex + 1;
            lbl_TotalPages.Content = pages;
            // Paging controls appear only when the records span more than one page. For example,
            // 107 records against 2 per page shows the Next button and the panel. The Previous
            // button is always collapsed here, whichever page is current.
            if (TotalRecords > FavouriteRecordPerPage)
            {
                btn_NextPage.Visibility = Visibility.Visible;
                btn_PreviousPage.Visibility = Visibility.Collapsed;
                pnl_Paging.Visibility = Visibility.Visible;
            }
            else
            {
                btn_NextPage.Visibility = Visibility.Collapsed;
                btn_PreviousPage.Visibility = Visibility.Collapsed;
                pnl_Paging.Visibility = Visibility.Collapsed;
            }
        }
    }
}
