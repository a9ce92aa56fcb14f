/*
 * Starts the main window and opens its working views. When the window loads, it hosts a local web
 * endpoint and starts a background loop that keeps asking the task job executor for work. It then
 * creates the folders and error log the application writes to, checks whether database settings
 * exist, loads tasks and snapshots, sends a heartbeat to each registered agent and shows the
 * signed-in account. Ribbon actions build views in taskTabs or in the gof panel: an agents view, a
 * database settings panel, or a tree-and-grid view that compares snapshot results read from each
 * snapshot folder's settings file and TaskHistory.xml. The agents and compare views replace an
 * existing tab of the same kind rather than adding a second one.
 */
using De.TorstenMandelkow.MetroChart;
using Microsoft.AspNet.SignalR;
using Microsoft.Owin.Hosting;
using Pelvera.SPInsight;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Communication;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Models;
using Pelvera.SPInsight.UserControls;
using Pelvera.Windows.Application.Logging;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Entity;
using System.Data.SqlClient;
using System.DirectoryServices;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Xml.Linq;
using System.Xml.XPath;
using System.Windows.Threading;

namespace Pelvera.SPInsight
{
    public partial class MainWindow : Window, IActions
    {
        /// <summary>
        /// Handles the Loaded event of the MainWindow control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.RoutedEventArgs"/> instance containing the event data.</param>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Every startup step shares this one try, so an exception in any step skips all later
            // steps, including the account name lines at the end; the error is only logged.
            try
            {
                // Registers this instance as the application's main window, so code that reaches
                // it through Application.Current.MainWindow finds this window.
                Application.Current.MainWindow = this;
                // The local server is started first; if it fails, StartServer logs the error and
                // returns, and loading continues.
                StartServer();
                // TaskRunnerLoad returns at once; its loop keeps running on a pool thread after
                // loading finishes.
                TaskRunnerLoad();
                // The log header, its splitter and the agents group start out hidden.
                this.logHeaderBorder.Visibility = Visibility.Collapsed;
                this.logHeaderGrid.Visibility = Visibility.Collapsed;
                this.logSplitter.Visibility = Visibility.Collapsed;
                this.agentsGroup.Visibility = Visibility.Collapsed;
                // The count check guards the access to index 2. Star widths split the space
                // between columns 0 and 2 in a 97.8 to 2.2 ratio: if these two star columns share
                // 1000 pixels, they get about 978 and 22. Dropping MinWidth to 0 lets column 2
                // shrink to that narrow strip.
                if (taskPaneGrid.ColumnDefinitions.Count > 2)
                {
                    this.taskPaneGrid.ColumnDefinitions[0].Width = new GridLength(97.8, GridUnitType.Star);
                    this.taskPaneGrid.ColumnDefinitions[2].Width = new GridLength(2.2, GridUnitType.Star);
                    this.taskPaneGrid.ColumnDefinitions[2].MinWidth = 0;
                }
                _snaphotRunner = new UserControls.SnapShotTaskRunner();
                // The working folders are made before anything reads from or writes to them, and
                // CreateFolder also configures the error log writer that the later log calls use.
                CreateActivityLog();
                CreateFolder();
                // Runs before the task list and snapshots load; when no configuration exists, it
                // adds and selects a settings tab.
                CheckSqlSettings();
                homeRibbonTab.IsSelected = true;
                LoadTaskList();
                LoadAllSnapshot();
                // InitializeHeartBeat and CheckLicenseAsync are both started without waiting, so
                // the window finishes loading while they run.
                InitializeHeartBeat();
                CheckLicenseAsync();
                string domainName = System.Environment.UserName;
                string Domain = System.Environment.UserDomainName;
                accountUserNameText.Text = Domain + "\\" + domainName;
                // The full name lookup is the last step, so an error while querying the directory
                // only leaves the full name text unset.
                string txt = GetUserFullName(Domain, domainName);
                accountFullNameText.Text = txt;
            }
            catch (Exception l)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Mainwindow", "Window_Loaded()", l.Message);
            }
        }

        public static string GetUserFullName(string domain, string userName)
        {
            DirectoryEntry entry = new DirectoryEntry("WinNT://" + domain + "/" + userName + ",User");
            return (string)entry.Properties["fullname"].Value;
        }

        /// <summary>
        /// Starts an endless loop on the thread pool. Each pass awaits StartTaskJob, so a new pass
        /// begins only after the previous job call completes. Nothing inside catches, so an
        /// exception from StartTaskJob ends the loop, and no exit condition stops it otherwise.
        /// </summary>
        public void TaskRunnerLoad()
        {
            Task.Run(async () =>
            {
                while (true)
                {
                    await TaskJobExecutor.Instance.StartTaskJob();
                }
            });
        }

        /// <summary>
        /// The static _filePath is assigned before CreateInstance, so the configuration folder path
        /// is in place when the instance is created. A null result is treated as no configuration:
        /// it clears _isConfigurationCompleted and opens a settings tab.
        /// </summary>
        public void CheckSqlSettings()
        {
            ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
            ConfigurationSettings _configSettings = ConfigurationSettings.CreateInstance(false);
            _isConfigurationCompleted = _configSettings != null;
            // With no configuration, the elements gof, gob, god, gok and goe are hidden, and a
            // SqlSettingsView tab is added and selected so the user sees it first.
            if (_configSettings == null)
            {
                //------ collapsed UIComponents  ----
                this.gof.Visibility = Visibility.Collapsed;
                this.gob.Visibility = Visibility.Collapsed;
                this.god.Visibility = Visibility.Collapsed;
                this.gok.Visibility = Visibility.Collapsed;
                this.goe.Visibility = Visibility.Collapsed;
                //------ collapsed UIComponents    ----
                SqlSettingsView _configurationSettings = new SqlSettingsView();
                DockPanel _titlePanel = new DockPanel();
                _titlePanel.HorizontalAlignment = HorizontalAlignment.Center;
                _titlePanel.VerticalAlignment = VerticalAlignment.Center;
                TextBlock _textblock = new TextBlock();
                _textblock.VerticalAlignment = VerticalAlignment.Bottom;
                // The header pairs the caption with a close button that receives this window.
                CloseButton _closeButton = new CloseButton(this);
                _textblock.Text = "Configuration Sql Settings ";
                // Only the caption gets a Tag here, ActionType.ViewSnapShot; the TabItem itself is
                // identified just by the name SqlSettings.
                _textblock.Tag = ActionType.ViewSnapShot;
                _titlePanel.Children.Add(_textblock);
                _titlePanel.Children.Add(_closeButton);

                this.taskTabs.Items.Add(new TabItem { Content = _configurationSettings, Header = _titlePanel, Visibility = Visibility.Visible, IsSelected = true, Name = "SqlSettings" });
            }
        }

        #region Private Methods

        /// <summary>
        /// Hosts the OWIN web application on port 8080 of the local machine and keeps the returned
        /// host in SignalR; disposing that object stops the server. Any startup failure, such as
        /// the port already being in use, is logged, and startup goes on without the server.
        /// </summary>
        private void StartServer()
        {
            try
            {
                SignalR = WebApp.Start("http://localhost:8080");
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "StartServer()", ex.Message);
            }
        }

        /// <summary>
        /// Sends one heartbeat message to each registered agent on a pool thread, so network calls
        /// do not hold up the window. The outer catch only sees errors raised while queuing the
        /// task. Errors thrown inside the lambda but outside the per-agent try stay in the returned
        /// task, which is not awaited.
        /// </summary>
        private void InitializeHeartBeat()
        {
            try
            {
                Task.Run(() =>
                {
                    DBConnectionString dBConnectionString = new DBConnectionString();
                    string _sqlConnectionString = dBConnectionString.GetConnectionString();
                    // An empty connection string means no database is configured, so there are no
                    // agents to contact and the work stops.
                    if (_sqlConnectionString == "")
                    {
                        return;
                    }
                    SharePointContext _sharePointContext = new SharePointContext(_sqlConnectionString);
                    // Enumerating the DbSet queries the ProvisionAgents table; each row gives the
                    // server name and port of one agent.
                    DbSet<ProvisionAgent> _agentDetails = _sharePointContext.ProvisionAgents;
                    foreach (ProvisionAgent _agent in _agentDetails)
                    {
                        string serverName = _agent.ServerName;
                        string port = _agent.Port;
                        Pelvera.SPInsight.Core.Communication.Binding _connection = new Pelvera.SPInsight.Core.Communication.Binding();
                        // Each agent has its own try, so an unreachable agent is logged and the
                        // loop moves on to the next.
                        try
                        {
                            // Availability is checked first; only agents that answer receive the
                            // heartbeat.
                            bool _agentAvailable = _connection.CreateProxy(serverName, port).IsAgentAvailable();
                            if (_agentAvailable)
                            {
                                ClientMessage _heartBeatJobMessage = new HeartbeatJobMessage();
                                XElement _clientMessages = _heartBeatJobMessage.GetMessage();
                                // The heartbeat XML is written into a memory stream. Position is
                                // reset to 0 so the agent reads the message from its start rather
                                // than from the end where Save left it.
                                using (MemoryStream _memoryStream = new MemoryStream())
                                {
                                    _clientMessages.Save(_memoryStream);
                                    _memoryStream.Position = 0;
                                    // A new proxy is created for the send, using the same server
                                    // name and port as the availability check.
                                    _connection.CreateProxy(serverName, port).ProcessMessage(_memoryStream);
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // The log entry names the agent and its farm, so a failed connection
                            // can be traced to one agent.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "InitializeHeartBeat", "Unable to connect to the agent " + _agent.AgentId + " belonging to " + _agent.Farm.Id, e.Message);
                        }
                    }
                });
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "InitializeHeartBeat", ex.Message);
            }
        }

        /// <summary>
        /// Creates the activity log folder under the shared documents folder, plus the Job, Tasks,
        /// Config and CompletedTask folders under the current user's documents folder. Each folder
        /// is created only when missing, so repeated startups keep existing contents. One try
        /// covers all five, so a failure stops every folder after it from being created.
        /// </summary>
        private void CreateActivityLog()
        {
            try
            {
                // LogDirectoryPath is a field, so other code in the class can use the activity log
                // location set here.
                LogDirectoryPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) + @"\Dockit SharePoint Manager\ActivityLog";
                if (!Directory.Exists(LogDirectoryPath))
                {
                    Directory.CreateDirectory(LogDirectoryPath);
                }
                //To create job folder
                string _jobFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\Dockit SharePoint Manager\Job";
                if (!Directory.Exists(_jobFolderPath))
                {
                    Directory.CreateDirectory(_jobFolderPath);
                }
                //To create task folder
                string _taskFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\Dockit SharePoint Manager\Tasks";
                if (!Directory.Exists(_taskFolderPath))
                {
                    Directory.CreateDirectory(_taskFolderPath);
                }
                //To create config folder
                string _configFolderpath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\Dockit SharePoint Manager\Config";
                if (!Directory.Exists(_configFolderpath))
                {
                    Directory.CreateDirectory(_configFolderpath);
                }
                //To create completed task image folder
                string _completedTaskFolderpath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\Dockit SharePoint Manager\CompletedTask";
                if (!Directory.Exists(_completedTaskFolderpath))
                {
                    Directory.CreateDirectory(_completedTaskFolderpath);
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Mainwindow", "createActivityLog()", ex.Message);
            }
        }

        /// <summary>
        /// Creates the configuration folder under the common application data folder and the shared
        /// files folder under the common documents folder, then sets up the text error log writer.
        /// The writer is configured only after the folders exist, and its log path is the ErrorLog
        /// folder inside filesPath.
        /// </summary>
        private void CreateFolder()
        {
            try
            {
                string appdataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\" + "Pelvera" + @"\" + "Dockit SharePoint Manager" + @"\" + "1x" + @"\" + "Config";
                if (!Directory.Exists(appdataPath))
                {
                    Directory.CreateDirectory(appdataPath);
                }
                filesPath = string.Format(@"{0}\{1}", Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "Dockit SharePoint Manager");
                if (!Directory.Exists(filesPath))
                {
                    Directory.CreateDirectory(filesPath);
                }
                // The product name, version and log path are set on ActiveErrorLogWriter after
                // CreateErrorLogWriter and before the first entry is written; that entry marks
                // application start.
                ErrorLog.CreateErrorLogWriter(LogFileType.Text);
                ErrorLog.ActiveErrorLogWriter.ProductLongName = "GenC2.AvalonClient";
                ErrorLog.ActiveErrorLogWriter.ProductName = "Task Manager";
                ErrorLog.ActiveErrorLogWriter.ProductVersion = "1.0";
                ErrorLog.ActiveErrorLogWriter.ErrorLogPath = filesPath + @"\ErrorLog";
                ErrorLog.ActiveErrorLogWriter.WriteToLog("App Start", "", "");
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Mainwindow", "createFolder()", ex.Message);
            }
        }

        /// <summary>
        /// Opens the agents view. It hides the other content elements, builds a tab holding a new
        /// AgentConnect control with a caption and close button, and tags both caption and tab with
        /// ActionType.ConnectAgent.
        /// </summary>
        private void Action_ConnectAgent(object a, RoutedEventArgs e)
        {
            this.gob.Visibility = Visibility.Collapsed;
            this.god.Visibility = Visibility.Collapsed;
            this.gof.Visibility = Visibility.Collapsed;
            this.goe.Visibility = Visibility.Collapsed;
            this.KoKYUZ.Visibility = Visibility.Collapsed;
            this.WSM71.Visibility = Visibility.Collapsed;
            this.goj.Visibility = Visibility.Collapsed;
            this.goh.Visibility = Visibility.Collapsed;
            this.gog.Visibility = Visibility.Collapsed;
            AgentConnect control = new AgentConnect(this);
            DockPanel _titlePanel = new DockPanel();
            _titlePanel.VerticalAlignment = VerticalAlignment.Center;
            _titlePanel.HorizontalAlignment = HorizontalAlignment.Stretch;
            TextBlock _textblock = new TextBlock();
            _textblock.VerticalAlignment = VerticalAlignment.Bottom;
            CloseButton _closeButton = new CloseButton(this);
            _closeButton.HorizontalAlignment = HorizontalAlignment.Right;
            _textblock.Text = "View Agents     ";
            _textblock.Tag = ActionType.ConnectAgent;
            _titlePanel.Children.Add(_textblock);
            _titlePanel.Children.Add(_closeButton);
            TabItem _provision = new TabItem();
            _provision.Content = control;
            _provision.Header = _titlePanel;
            _provision.Visibility = Visibility.Visible;
            _provision.IsSelected = true;
            _provision.Tag = ActionType.ConnectAgent;
            _provision.Name = "ConnectAgent";
            bool IsExist = false;
            TabItem uc = null;
            // Finds an existing agents tab by Tag. The static Equals compares the boxed enum
            // values, whereas == on object would compare references. When more than one tab
            // matches, only the last match is removed.
            foreach (TabItem item in taskTabs.Items)
            {
                if (Equals(item.Tag, _provision.Tag))
                {
                    IsExist = true;
                    uc = item;
                }
            }
            // Replacing the tab rather than reusing it gives a fresh AgentConnect each time and
            // moves the tab to the end of the strip; the new tab is selected because IsSelected
            // was set.
            if (IsExist)
            {
                taskTabs.Items.Remove(uc);
                taskTabs.Items.Add(_provision);
            }
            else
                taskTabs.Items.Add(_provision);
        }

        /// <summary>
        /// Shows the database settings inline in the gof panel instead of as a tab; every other
        /// content element listed is collapsed, so gof is the only one visible.
        /// </summary>
        private void Action_SqlSetting(object a, RoutedEventArgs e)
        {
            this.gob.Visibility = Visibility.Collapsed;
            this.goe.Visibility = Visibility.Collapsed;
            this.god.Visibility = Visibility.Collapsed;
            this.gof.Visibility = Visibility.Visible;
            this.KoKYUZ.Visibility = Visibility.Collapsed;
            this.WSM71.Visibility = Visibility.Collapsed;
            this.goj.Visibility = Visibility.Collapsed;
            this.goh.Visibility = Visibility.Collapsed;
            this.gog.Visibility = Visibility.Collapsed;
            SqlSettingsView _sqlSettingsView = new SqlSettingsView(this);
            // Both branches leave gof holding just the new SqlSettingsView, so opening the
            // settings again replaces the old view instead of stacking another.
            if (this.gof.Children.Count > 0)
            {
                this.gof.Children.Clear(); this.gof.Children.Insert(0, _sqlSettingsView);
            }
            else
            {
                this.gof.Children.Insert(0, _sqlSettingsView);
            }
        }

        /// <summary>
        /// Chooses the view for the snapshot selection. Two or more selected items go to a
        /// comparison; a single item of task type "T101" goes to RevertToSnapShot with its task
        /// name; any other single item opens its result view. With nothing selected nothing
        /// happens, and any exception is discarded.
        /// </summary>
        public void LaunchViewSnapShot()
        {
            try
            {
                if (snapshotList.SelectedItems.Count > 1)
                {
                    ViewCompare();
                }
                else
                {
                    SnapShotViewModel _snapshot = snapshotList.SelectedItem as SnapShotViewModel;
                    if (_snapshot != null)
                    {
                        if (_snapshot.TaskType == "T101")
                        {
                            RevertToSnapShot(_snapshot.TaskName);
                        }
                        else
                        {
                            ViewCompare();
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Builds the comparison view from the selected snapshots. The snapshot folder held in each
        /// item's Tag supplies a settings file and TaskHistory.xml, and these become
        /// InventorySettings entries. A tree is then built beside a grid and shown in a tab named
        /// Compare. Exceptions are discarded, so a missing or unreadable file leaves the view
        /// unopened.
        /// </summary>
        public void ViewCompare()
        {
            try
            {
                SnapShotViewModel _snapshot = null;
                LiveCompareSettings _liveCompareSettings = null;
                TaskSettings _taskSettings = null;
                string _sharePointObject = "";
                List<InventorySettings> _inventoryList = new List<InventorySettings>();
                if (snapshotList.SelectedItems.Count > 1)
                {
                    // With several items, the first selected item's SharePointObject decides which
                    // kind of tree is built; each item then adds one inventory entry read from its
                    // own settings and history.
                    var _selectedItems = snapshotList.SelectedItems;
                    _snapshot = snapshotList.SelectedItems[0] as SnapShotViewModel;
                    _sharePointObject = _snapshot.SharePointObject;
                    foreach (SnapShotViewModel item in _selectedItems)
                    {
                        var _snapShotTaskName = item.TaskName;
                        var _tag = item.Tag;
                        var _taskhistoryFile = _tag + "\\TaskHistory.xml";
                        var _taskSettingsPath = _tag + "\\settings";
                        string _taskSettingsFile = TaskBase.GetTaskSettingsFile(_snapShotTaskName, _taskSettingsPath);
                        // _taskSettings is reassigned on each pass, so after the loop it holds the
                        // last selected item's settings, which the tree builders below use.
                        _taskSettings = XmlSerializationManager<TaskSettings>.Deserialize(_taskSettingsFile);
                        if (_taskSettings != null)
                        {
                            _taskSettings._taskSettingsPath = _taskSettingsPath;
                            _taskSettings.Read();
                        }
                        XPathDocument doc = new XPathDocument(_taskhistoryFile);
                        XPathNavigator navigator = doc.CreateNavigator();
                        // JobId and StartTime are read as attributes of the TaskHistory element;
                        // for example, JobId "12" gives UniqueId 12. Convert.ToInt32 throws on a
                        // value that is not a number.
                        InventorySettings _inventory = new InventorySettings() { UniqueId = Convert.ToInt32(navigator.SelectSingleNode("//TaskHistory/@JobId").Value), TaskStarted = Convert.ToDateTime(navigator.SelectSingleNode("//TaskHistory/@StartTime").Value), TaskName = _taskSettings.TaskName, Scope = _taskSettings.SourceSite.Scope, JobType = _taskSettings.TaskType };
                        _inventoryList.Add(_inventory);
                    }
                }
                else
                {
                    // A single item is read as LiveCompareSettings, whose SiteDetails can list
                    // several sites.
                    _snapshot = snapshotList.SelectedItem as SnapShotViewModel;
                    if (_snapshot != null)
                    {
                        _sharePointObject = _snapshot.SharePointObject;
                        var _taskhistoryFile = _snapshot.Tag + "\\TaskHistory.xml";
                        var _taskSettingsPath = _snapshot.Tag + "\\settings";
                        string _taskSettingsFile = TaskBase.GetTaskSettingsFile(_snapshot.TaskName, _taskSettingsPath);
                        _liveCompareSettings = XmlSerializationManager<LiveCompareSettings>.Deserialize(_taskSettingsFile);
                        if (_liveCompareSettings != null)
                        {
                            _liveCompareSettings.TaskSettingsPath = _taskSettingsPath;
                            _liveCompareSettings.Read();
                        }
                        XPathDocument doc = new XPathDocument(_taskhistoryFile);
                        XPathNavigator navigator = doc.CreateNavigator();
                        // Here JobId may hold several comma-separated ids, one per site. For JobId
                        // "12,15", two entries are made: id 12 paired with SiteDetails[0] and id
                        // 15 with SiteDetails[1], both with the same StartTime. SiteDetails
                        // therefore needs at least as many entries as there are ids.
                        var _uniqueIds = navigator.SelectSingleNode("//TaskHistory/@JobId").Value.Split(',').ToList();
                        int _count = 0;
                        foreach (var uniqueId in _uniqueIds)
                        {
                            InventorySettings _inventory = new InventorySettings() { UniqueId = Convert.ToInt32(uniqueId), TaskStarted = Convert.ToDateTime(navigator.SelectSingleNode("//TaskHistory/@StartTime").Value), TaskName = _liveCompareSettings.TaskName, Scope = _liveCompareSettings.SiteDetails[_count].SourceSite.Scope, JobType = _liveCompareSettings.TaskType, NodeText = _liveCompareSettings.SiteDetails[_count].SourceSite.URL };
                            _inventoryList.Add(_inventory);
                            _count++;
                        }
                    }
                }
                // Without at least one inventory entry, no view is opened and the ribbon is left
                // unchanged.
                if (_inventoryList.Count > 0)
                {
                    this.gob.Visibility = Visibility.Collapsed;
                    this.gof.Visibility = Visibility.Collapsed;
                    this.goe.Visibility = Visibility.Collapsed;
                    this.god.Visibility = Visibility.Collapsed;
                    this.KoKYUZ.Visibility = Visibility.Collapsed;
                    this.WSM71.Visibility = Visibility.Collapsed;
                    this.goh.Visibility = Visibility.Collapsed;
                    this.gog.Visibility = Visibility.Collapsed;
                    this.goj.Visibility = Visibility.Collapsed;
                    //TreeListview to tabitem
                    treeGridView = new TreeListView(_inventoryList, this);
                    treeView = new TreeViewUserControl(treeGridView);
                    List<TreeViewItemData> treeViewList = new List<TreeViewItemData>();
                    List<TreeViewItemData> treeViewNode = null;
                    // Library and List snapshots are grouped under one "List and Library" node;
                    // any other object type gets a "Site" root whose children come from
                    // AddSiteTreeViewItems.
                    if (_sharePointObject == "Library" || _sharePointObject == "List")
                    {
                        TreeViewItemData _siteListNode = new TreeViewItemData();
                        _siteListNode.Title = "List and Library";
                        _siteListNode.Image = @"../Images/itgen.png";
                        _siteListNode.TreeViewItemType = SPTreeNodeType.SiteListNode;
                        _siteListNode.Expand = true;
                        _siteListNode.Children = new ObservableCollection<TreeViewItemData>();
                        treeViewNode = new List<TreeViewItemData>();
                        if (snapshotList.SelectedItems.Count > 1)
                        {
                            AddListTreeViewItems(ref _siteListNode, _taskSettings);
                        }
                        else
                        {
                            // In the single-item case, the tree is built from SiteDetails[0] only,
                            // while the grid entries above cover every listed site.
                            AddListTreeViewItems(ref _siteListNode, _liveCompareSettings.SiteDetails[0]);
                        }
                        treeViewList = new List<TreeViewItemData>();
                        treeViewList.Add(_siteListNode);
                    }
                    else
                    {
                        TreeViewItemData _siteNode = new TreeViewItemData();
                        _siteNode.Image = @"/Images/SharePointFoundation16.png";
                        _siteNode.Title = "Site";
                        _siteNode.TreeViewItemType = SPTreeNodeType.ParentSite;
                        _siteNode.Expand = true;
                        treeViewNode = new List<TreeViewItemData>();
                        if (snapshotList.SelectedItems.Count > 1)
                        {
                            AddSiteTreeViewItems(ref treeViewNode, _taskSettings);
                        }
                        else
                        {
                            AddSiteTreeViewItems(ref treeViewNode, _liveCompareSettings.SiteDetails[0]);
                        }
                        _siteNode.Children = new ObservableCollection<TreeViewItemData>(treeViewNode);
                        treeViewList = new List<TreeViewItemData>();
                        treeViewList.Add(_siteNode);
                    }
                    // The tree control is inserted at index 0 of treeViewGrid, so it comes before
                    // any children already there.
                    treeView.treeView.ItemsSource = treeViewList;
                    treeGridView.treeViewGrid.Children.Insert(0, treeView);

                    DockPanel _titlePanel = new DockPanel();
                    _titlePanel.VerticalAlignment = VerticalAlignment.Center;
                    _titlePanel.HorizontalAlignment = HorizontalAlignment.Stretch;
                    TextBlock _textblock = new TextBlock();
                    _textblock.VerticalAlignment = VerticalAlignment.Bottom;
                    CloseButton _closeButton = new CloseButton(this);
                    _closeButton.HorizontalAlignment = HorizontalAlignment.Right;
                    // The caption reads "Compare Snapshots" when several items are selected, or
                    // "View Result" with the task name for one.
                    if (snapshotList.SelectedItems.Count > 1)
                    {
                        _textblock.Text = "Compare Snapshots   ";
                    }
                    else
                    {
                        _textblock.Text = "View Result (" + _snapshot.TaskName + ")  ";
                    }
                    _textblock.Tag = ActionType.ViewCompare;
                    _titlePanel.Children.Add(_textblock);
                    _titlePanel.Children.Add(_closeButton);
                    using (DisposableTabItem _item = new DisposableTabItem())
                    {
                        _item.Content = treeGridView;
                        _item.Tag = ActionType.ViewCompare;
                        _item.Header = _titlePanel;
                        _item.Visibility = Visibility.Visible;
                        _item.IsSelected = true;
                        _item.Name = "Compare";
                        bool IsExist = false;
                        TabItem uc = null;
                        // Unlike the agents tab, this match is by Name, so any tab named Compare
                        // is replaced, including one added by CloseTabByView.
                        foreach (TabItem item in taskTabs.Items)
                        {
                            if (item.Name == _item.Name)
                            {
                                IsExist = true;
                                uc = item;
                            }
                        }
                        if (IsExist)
                        {
                            taskTabs.Items.Remove(uc);
                            taskTabs.Items.Add(_item);
                        }
                        else
                            taskTabs.Items.Add(_item);
                    }
                    // Switches the ribbon to filter mode for the open comparison. The snapshots
                    // group is relabeled Filters, the run and view buttons and gmw, xveFQ and XiTT
                    // are hidden, and the job progress panel and bar are shown.
                    this.snapshotsGroup.Header = "Filters";
                    this.btnRunNow.Visibility = Visibility.Collapsed;
                    this.gmw.Visibility = Visibility.Collapsed;
                    this.xveFQ.Visibility = Visibility.Collapsed;
                    this.XiTT.Visibility = Visibility.Collapsed;
                    this.btnViewSnapshot.Visibility = Visibility.Collapsed;
                    this.jobProgressPanel.Visibility = Visibility.Visible;
                    this.jobProgressBar.Visibility = Visibility.Visible;
                    this.btnViewTask.Visibility = Visibility.Collapsed;

                }
            }

            catch (Exception)
            {
            }
        }


        /// <summary>
        /// Event handler form of LaunchViewSnapShot, so ribbon buttons can route their click to it.
        /// </summary>
        private void LaunchViewSnapShot(object a, RoutedEventArgs e)
        {
            LaunchViewSnapShot();
        }

        /// <summary>
        /// Adds a Compare tab back with the current treeGridView, using the given StackPanel as its
        /// header; an argument of any other type gives a null header. The add is queued on the
        /// dispatcher of the calling thread. An argument whose static type is StackPanel binds to
        /// the empty overload below instead of this one.
        /// </summary>
        private void CloseTabByView(object a)
        {
            try
            {
                StackPanel closeTab = a as StackPanel;
                Dispatcher.CurrentDispatcher.BeginInvoke((Action)(() =>
                {
                    this.taskTabs.Items.Add(new TabItem { Content = treeGridView, Header = closeTab, Visibility = Visibility.Visible, IsSelected = true, Name = "Compare" });
                    Dispatcher.Run();
                }));
            }
            catch (Exception)
            {
            }

        }

        private void CloseTabByView(StackPanel a)
        {
        }
        #endregion Private Methods



    }
}
