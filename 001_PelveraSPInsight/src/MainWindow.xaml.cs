/*
 * Runs the main application window, which opens task editors and task runners as closable tabs in
 * the tab control named tabMaintain. LaunchNewTask and EditTask build a settings object for task
 * type T101 or T301 from the tasks folder. Each wraps the matching user control in a tab whose
 * header holds a title and a CloseButton given this window. RunNowTask starts a task through a COM
 * scheduler object when a scheduled task of that name exists, or else by launching the job
 * executable as a child process tracked by a TaskRuntimeMonitor; it then shows a runner view for
 * the task type. Close buttons call back into IActions.CloseTab, which can ask for confirmation
 * before a tab is removed.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using Pelvera.SPInsight.UserControls;
using System.Diagnostics;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core;
using Microsoft.SharePoint.Client;
using System.Windows.Forms;
using Pelvera.SPInsight.Utilities;
using Wf = System.Windows.Forms;
using MessageBox = System.Windows.MessageBox;
using Microsoft.Owin.Hosting;
using Microsoft.Owin.Host.HttpListener;
using Microsoft.AspNet.SignalR;
using Owin;
using Microsoft.Owin.Cors;
using System.Threading;
using Pelvera.SPInsight.Core.Models.DataModels;
using Microsoft.SharePoint;
using Microsoft.Win32;
using System.Security.Cryptography.X509Certificates;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application;
using Pelvera.Windows.Application.Schedule;
using TempLog = Pelvera.SPInsight.Core.TaskStatusMonitor;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window, IActions, IDisposable
    {

        #region Local Properties
        /// <summary>
        /// Will store the value of Activity Log directory in CommonDocuments
        /// </summary>
        internal string LogDirectoryPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) + @"\Dockit SharePoint Manager\ActivityLog";

        /// <summary>
        /// Will store the value of files directory path.
        /// </summary>
        internal string filesPath = string.Empty;

        private DBConnectionString dbConnectionString = new DBConnectionString();

        /// <summary>
        /// Launch New Task
        /// </summary>
        public string _taskName = "";

        /// <summary>
        /// Instance for Ribbon Window Interop
        /// </summary>
        private System.Windows.Interop.WindowInteropHelper hwndWPFWindow;

        /// <summary>
        /// Instance of an Agentconnect User Control
        /// </summary>
        public UserControls.AgentConnect agentConnect;

        /// <summary>
        /// Instance of a Treeview User Control
        /// </summary>
        public UserControls.TreeViewUserControl treeView;

        /// <summary>
        /// Instance of treeview Context Menu
        /// </summary>
        private System.Windows.Controls.ContextMenu treListViewContextMenu;

        /// <summary>
        /// Instance of a TreeGridView User Control
        /// </summary>
        public UserControls.TreeListView treeGridView;

        /// <summary>
        /// Settings of the last T101 task opened by LaunchNewTask or EditTask; each call replaces
        /// it.
        /// </summary>
        public TaskSettings _taskSettings;

        /// <summary>
        /// Settings of the last T301 task opened by LaunchNewTask or EditTask; each call replaces
        /// it.
        /// </summary>
        public LiveCompareSettings _liveCompareSettings;

        public List<LiveCompareSettingsSite> _liveCompareSettingsSite;

        public bool skip = false;

        /// <summary>
        /// Live compare runner control; RunNowTask creates a new one on every T301 run and stores
        /// it here, replacing the previous one.
        /// </summary>
        public UserControls.CompareTaskRunner _liveCompareTaskRunner;

        /// <summary>
        /// Snapshot runner control that RunNowTask relabels for T101 runs; it is not created in
        /// this code, so it must be assigned before a T101 run reaches it.
        /// </summary>
        public SnapShotTaskRunner _snaphotRunner;

        /// <summary>
        /// Instance of a SharePointContext Model
        /// </summary>
        public SharePointContext context;

        public ScheduleDetails _scheduleDetails;

        private const string HeavyObject = " ... nulled the HeavyObject ...";

        internal CancellationTokenSource tokenSource = new CancellationTokenSource();

        public IDisposable SignalR { get; set; }

        const string ServerURI = "http://localhost:8080";

        #endregion Local Properties

        /// <summary>
        /// Default Constructor of MainWindow
        /// </summary>
        public MainWindow()
        {
            // Any exception while loading the markup is swallowed, so the constructor does not
            // throw from this step.
            try
            {
                InitializeComponent();
            }
            catch (Exception)
            {
            }
        }



        /// <summary>
        /// Method to execute operations when a user control close button is clicked.
        /// </summary>
        /// <param name="item">Item to Close</param>
        /// <param name="promptRequired">true or false</param>
        void IActions.CloseTab(System.Windows.Controls.TabItem item, bool promptRequired)
        {
            try
            {
                // A null item is ignored and nothing is closed.
                System.Windows.Controls.TabItem tabItem = item;

                if (tabItem != null)
                {
                    // The owning TabControl is found through Parent; the as-cast yields null when
                    // the tab's parent is not a TabControl.
                    System.Windows.Controls.TabControl tabControl = tabItem.Parent as System.Windows.Controls.TabControl;

                    // closeAction returns None when no prompt is needed, so only an explicit
                    // Cancel from the dialog keeps the tab open.
                    if (closeAction(tabItem, promptRequired) != MessageBoxResult.Cancel)
                    {
                        if (tabControl != null)
                        {
                            // Content is cleared before removal so the user control is detached
                            // from the tab.
                            tabItem.Content = null;
                        }
                        tabControl.Items.Remove(tabItem);
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged with class and method names rather than rethrown, so a close
                // click does not bring down the window.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "IActions.CloseTab", ex.Message);
            }
        }

        /// <summary>
        /// Close Action Method
        /// </summary>
        /// <param name="message"></param>
        /// <returns></returns>
        public MessageBoxResult CloseAction(string message)
        {
            // Starts as None, so a dialog that sets no result confirms nothing.
            MessageBoxResult result = MessageBoxResult.None;
            // Shows the confirmation dialog with the caller's message and returns the Result the
            // dialog holds after it closes.
            ConfirmClose dockitConfirm = new ConfirmClose();
            dockitConfirm.txtMessage.Text = message;
            // The helper is kept in the hwndWPFWindow field, which every dialog opened by this
            // window overwrites.
            this.hwndWPFWindow = new System.Windows.Interop.WindowInteropHelper(dockitConfirm);
            // Setting the owner to this window's handle ties the dialog to the main window while
            // it is shown.
            hwndWPFWindow.Owner = new System.Windows.Interop.WindowInteropHelper(this).Handle;
            // ShowDialog blocks until the dialog closes, so Result is read only after the user has
            // answered.
            dockitConfirm.ShowDialog();
            result = dockitConfirm.Result;
            return result;
        }

        /// <summary>
        /// Shows the Confirm close window
        /// </summary>
        /// <param name="tabitem">tab that has to be closed</param>
        /// <param name="promptRequired">prompt needs to be shown or not</param>
        /// <returns></returns>
        private System.Windows.MessageBoxResult closeAction(System.Windows.Controls.TabItem tabitem, bool promptRequired)
        {
            // Without a prompt the result stays None, which the caller treats as permission to
            // close because it is not Cancel.
            System.Windows.MessageBoxResult result = MessageBoxResult.None;
            if (promptRequired)
            {
                // Unlike CloseAction, no message text is set here, so the dialog shows whatever
                // text it has by itself.
                ConfirmClose dockitConfirm = new ConfirmClose();
                this.hwndWPFWindow = new System.Windows.Interop.WindowInteropHelper(dockitConfirm);
                hwndWPFWindow.Owner = new System.Windows.Interop.WindowInteropHelper(this).Handle;
                dockitConfirm.ShowDialog();
                result = dockitConfirm.Result;
            }

            return result;
        }

        /// <summary>
        /// Makes the app to show in foreground
        /// </summary>
        public void BringToForeground()
        {
            // A hidden or minimized window is shown and restored first, so the activation below
            // acts on a visible window.
            if (this.WindowState == WindowState.Minimized || Visibility == System.Windows.Visibility.Hidden)
            {
                Show();
                WindowState = WindowState.Normal;
            }

            // According to some sources these steps guarantee that an app will be brought to foreground.
            Activate();
            Topmost = true;
            Topmost = false;
            Focus();
        }

        /// <summary>
        /// Method to run the task once
        /// </summary>
        /// <param name="taskname"></param>
        /// <param name="taskType"></param>
        /// <param name="taskDetails"></param>
        private void RunNowTask(string taskName, string taskType, string taskDetails)
        {
            // One monitor per call; its exit handler is wired only in the child process branch
            // below.
            TaskRuntimeMonitor monitor = new TaskRuntimeMonitor();

            // A task the scheduler knows is started through the scheduler; any other task runs as
            // a local child process.
            if (ScheduleTaskSettings.IsTaskExists(taskName, true))
            {
                // A scheduled task that is already running is not started again; the user gets an
                // information box instead.
                if (ScheduleTaskSettings.IsTaskRunning(taskName))
                {
                    System.Windows.MessageBox.Show("A scheduled task" + taskName + "  is already running.", "Run Now", MessageBoxButton.OK, MessageBoxImage.Information);
                }
                else
                {
                    dynamic client = null;
                    try
                    {
                        // The scheduler is reached late-bound through COM: the type is found by
                        // ProgID, instantiated, and StartTask called dynamically, so a missing
                        // registration or member shows up only as a runtime exception, which is
                        // logged below.
                        var typeobj = Type.GetTypeFromProgID("DockitSPMgrScheduleMgr.JobScheduler");
                        client = Activator.CreateInstance(typeobj);
                        client.StartTask(taskName);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "RunNowTask", ex.Message);
                    }
                    finally
                    {                        
                        // The reference is dropped in finally whether or not the start succeeded.
                        client = null;
                    }
                }
            }
            else
            {

                // Static flag on TaskManagerBase, set before launching, so other code that reads
                // it sees a run-now request.
                TaskManagerBase.RunTaskNow = true;
                string arguments = "/noprompt";

                if (TaskManagerBase.RunTaskNow)
                {
                    // Launch failures, such as a missing executable, are caught here without
                    // logging.
                    try
                    {

                        Process proc = new Process();
                        proc.EnableRaisingEvents = true;
                        // EnableRaisingEvents must be true before Start for Exited to fire, which
                        // lets the monitor react when the job process ends.
                        proc.Exited += new EventHandler(monitor.TaskRunnerProcess_Exited);

                        // The job executable is looked for in this application's startup folder.
                        proc.StartInfo.FileName = Wf.Application.StartupPath + "\\DockitSPMgrJob.exe";
                        // The name is wrapped in quotes with embedded quotes escaped as
                        // backslash-quote, and a null name becomes empty; for the name Daily "A"
                        // the argument string is "Daily \"A\"" /noprompt" with the closing quote
                        // character appended last.
                        proc.StartInfo.Arguments = "\"" + (taskName ?? string.Empty).Replace("\"", "\\\"") + "\" " + arguments + "\"";
                        proc.StartInfo.Verb = "Open";

                        proc.Start();
                        // The started process is registered under the task name so the monitor can
                        // track it while it runs.
                        monitor.AddTaskToRunningList(taskName, proc);

                    }
                    catch (Exception)
                    {
                    }
                }
            }


            // This runs after either start branch, including the case where a scheduled task was
            // already running; only T101 and T301 show a runner view.
            if (taskType == "T101")
            {
                DockPanel dPanel = null;
                TextBlock headerText = null;
                UserControls.CloseButton closeBtn = null;

                snapShotAnalyzer.Visibility = Visibility.Visible;
                // Star widths of 78.5 and 21.5 split the analyzer grid roughly 79 to 21, and the
                // right column is kept at least 140 units wide.
                snapShotAnalyzerGrid.ColumnDefinitions[0].Width = new System.Windows.GridLength(78.5, GridUnitType.Star);
                snapShotAnalyzerGrid.ColumnDefinitions[2].Width = new System.Windows.GridLength(21.5, GridUnitType.Star);
                snapShotAnalyzerGrid.ColumnDefinitions[2].MinWidth = 140;
                snapShotTaskRunnerLogView.Visibility = System.Windows.Visibility.Visible;
                snapShotTaskRunnerLogBorder.Visibility = Visibility.Visible;
                rightPane.Visibility = Visibility.Visible;

                List<TempLog> Templog = null;
                // Log entries build up across runs in the list held as TaskLog's DataContext; a
                // new list is made only when none is set yet.
                if (TaskLog.DataContext == null)
                {
                    Templog = new List<TempLog>();
                }
                else
                {
                    Templog = TaskLog.DataContext as List<TempLog>;
                }
                // DataContext is cleared and set again around the add, because a List raises no
                // change notice, so rebinding makes the view read the new entry.
                TaskLog.DataContext = null;
                // The new entry starts as Not Started with its status and completion parts
                // collapsed.
                TempLog templog = new TempLog();
                templog.TaskName = taskName;
                templog.TaskDescription = taskDetails;
                templog.FG = "#2b579a";
                templog.TickIcon = "../Images/TickIcon.png";
                templog.StatusText = "Not Started";
                templog.Status = "Collapsed";
                templog.Completed = "Collapsed";
                Templog.Add(templog);
                TaskLog.DataContext = Templog;

                // The ribbon is disabled here, and nothing in this method enables it again.
                tsRibbon.IsEnabled = false;
                // The existing snapshot runner control is reused and relabelled for this task
                // rather than recreated.
                _snaphotRunner.txtTaskName.Text = taskName;
                _snaphotRunner.txtTaskDescription.Text = taskDetails;
                _snaphotRunner.lblLogo.Text = "Not Started";
                _snaphotRunner.appCommonProgress.Visibility = Visibility.Collapsed;
                dPanel = new DockPanel();
                dPanel.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                dPanel.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                headerText = new TextBlock();
                headerText.VerticalAlignment = System.Windows.VerticalAlignment.Bottom;
                closeBtn = new UserControls.CloseButton(this);
                headerText.Text = "SnapShot Task Runner ";
                headerText.Tag = UserControls.ActionType.ViewSnapShot;
                dPanel.Children.Add(headerText);
                dPanel.Children.Add(closeBtn);
                // The snapshot runner tab is added collapsed and unselected, while the analyzer
                // pane and log shown above are what becomes visible.
                TabItem newTab = new TabItem();
                newTab.Content = _snaphotRunner;
                newTab.Header = dPanel;
                newTab.Visibility = Visibility.Collapsed;
                newTab.IsSelected = false;
                newTab.Name = "snapShotTaskRunner";
                newTab.Tag = UserControls.ActionType.SnapshotTaskRunner;
                bool isExisting = false;

                TabItem tabItem = null;
                // Looks for an earlier runner tab by comparing Tag values, skipping tabs with no
                // Tag, and stops at the first match.
                foreach (TabItem item in tabMaintain.Items)
                {
                    if (item.Tag != null)
                    {
                        if (item.Tag == newTab.Tag)
                        {
                            isExisting = true;
                            tabItem = item;
                            break;
                        }
                        else
                        {
                            isExisting = false;
                            continue;
                        }
                    }
                }


                // A matched tab is replaced by the new one, which is appended at the end rather
                // than put back in the old position; otherwise the new tab is simply added.
                if (isExisting == true)
                {
                    tabMaintain.Items.Remove(tabItem);
                    tabMaintain.Items.Add(newTab);
                }
                else
                {
                    tabMaintain.Items.Add(newTab);
                }
            }
            else if (taskType == "T301")
            {
                DockPanel dPanel = null;
                TextBlock headerText = null;
                UserControls.CloseButton closeBtn = null;

                // Unlike T101, a new runner control is created on every run.
                _liveCompareTaskRunner = new UserControls.CompareTaskRunner();
                _liveCompareTaskRunner.TaskName = taskName;
                _liveCompareTaskRunner.txtTaskName.Text = taskName;
                _liveCompareTaskRunner.txtTaskDescription.Text = taskDetails;
                // Both the main label and the footer start at the agent collection stage text.
                _liveCompareTaskRunner.lblLogo.Text = "Collecting Agent Details";
                _liveCompareTaskRunner.lbllogofooter.Text = "Collecting Agent Details";

                dPanel = new DockPanel();
                dPanel.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                dPanel.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                headerText = new TextBlock();
                headerText.VerticalAlignment = System.Windows.VerticalAlignment.Bottom;
                closeBtn = new UserControls.CloseButton(this);
                headerText.Text = "Live Compare Task Runner ";
                headerText.Tag = UserControls.ActionType.LiveCompareTaskRunner;
                dPanel.Children.Add(headerText);
                dPanel.Children.Add(closeBtn);
                TabItem newTab = new TabItem();
                newTab.Content = _liveCompareTaskRunner;
                newTab.Header = dPanel;
                newTab.Visibility = Visibility.Visible;
                // This tab is visible and selected, so the live compare runner comes to the front.
                newTab.IsSelected = true;
                newTab.Name = "liveCompareTaskRunner";
                newTab.Tag = UserControls.ActionType.LiveCompareTaskRunner;
                bool isExisting = false;

                TabItem tabItem = null;
                // Scans every tab, skipping untagged ones, and sets isExisting from each tagged
                // tab's comparison with the new tab's Tag.
                foreach (TabItem item in tabMaintain.Items)
                {
                    if (item.Tag != null)
                    {
                        if (item.Tag == newTab.Tag)
                        {
                            isExisting = true;
                            tabItem = item;

                        }
                        else
                        {
                            isExisting = false;

                        }
                    }
                }


                // When marked as existing, tabItem is removed and the new tab is appended.
                if (isExisting == true)
                {
                    tabMaintain.Items.Remove(tabItem);
                    tabMaintain.Items.Add(newTab);
                }
                else
                {
                    tabMaintain.Items.Add(newTab);
                }
            }

        }

        /// <summary>
        /// For Edit Task
        /// </summary>
        /// <param name="taskname">Taskname</param>
        /// <param name="tastType">Task Type against the MENU ITEM</param>
        private void EditTask(string taskname, TaskType tastType)
        {
            DockPanel dPanel = null;
            TextBlock headerText = null;
            UserControls.CloseButton closeBtn = null;

            // Exceptions are caught without logging, so a failed load shows the user nothing.
            try
            {
                switch (tastType)
                {

                    case TaskType.T101:
                        // Loads the saved T101 settings by name; the editor is built with true
                        // here, where LaunchNewTask passes false for a new task.
                        _taskSettings = TaskSettings.CreateInstance(taskname, TaskType.T101.ToString(), TaskManagerBase.TasksFolderPath);
                        UserControls.TakeSnapShot taketSnapshot = new UserControls.TakeSnapShot(_taskSettings, true);
                        // The editor's action button is relabelled for editing.
                        taketSnapshot.btnTask.Text = "Edit Task ";
                        dPanel = new DockPanel();
                        dPanel.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                        dPanel.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
                        headerText = new TextBlock();
                        headerText.VerticalAlignment = System.Windows.VerticalAlignment.Bottom;
                        closeBtn = new UserControls.CloseButton(this);
                        headerText.Text = taskname;
                        headerText.Tag = UserControls.ActionType.TakeSnapShot;
                        dPanel.Children.Add(headerText);
                        dPanel.Children.Add(closeBtn);
                        // Every edit opens a new tab without checking for an open one; this T101
                        // tab gets no Tag.
                        tabMaintain.Items.Add(new TabItem { Content = taketSnapshot, Header = dPanel, Visibility = System.Windows.Visibility.Visible, IsSelected = true, Name = "EditTask" });

                        break;
                    case TaskType.T301:
                        // Same steps for a live compare task; this tab is tagged LiveCompare like
                        // a new live compare tab.
                        _liveCompareSettings = LiveCompareSettings.CreateInstance(taskname, TaskType.T301.ToString(), TaskManagerBase.TasksFolderPath);
                        LiveCompare livecompare = new LiveCompare(_liveCompareSettings, true);
                        livecompare.btnTask.Text = "Edit Task ";
                        dPanel = new DockPanel();
                        dPanel.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                        dPanel.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
                        headerText = new TextBlock();
                        headerText.VerticalAlignment = System.Windows.VerticalAlignment.Bottom;
                        closeBtn = new UserControls.CloseButton(this);
                        headerText.Text = taskname;
                        headerText.Tag = UserControls.ActionType.LiveCompare;
                        dPanel.Children.Add(headerText);
                        dPanel.Children.Add(closeBtn);
                        tabMaintain.Items.Add(new TabItem { Content = livecompare, Header = dPanel, Visibility = System.Windows.Visibility.Visible, IsSelected = true, Name = "LiveCompare", Tag = UserControls.ActionType.LiveCompare });

                        break;

                }


            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Launches the Task.
        /// For Launching new Tasks.
        /// </summary>
        /// <param name="tastType">Task Type against the MENU ITEM CLICKED</param>
        private void LaunchNewTask(TaskType tastType)
        {
            DockPanel dPanel = null;
            TextBlock headerText = null;
            UserControls.CloseButton closeBtn = null;

            try
            {

                switch (tastType)
                {
                    case TaskType.T101:
                        // An empty name is passed here, where EditTask passes the saved task name.
                        _taskSettings = TaskSettings.CreateInstance("", TaskType.T101.ToString(), TaskManagerBase.TasksFolderPath);
                        // The using block calls Dispose on the settings when it exits, after the
                        // editor has been built and its tab added; the field keeps the reference.
                        using (_taskSettings)
                        {
                            UserControls.TakeSnapShot t101Loadobj = new UserControls.TakeSnapShot(_taskSettings, false);
                            dPanel = new DockPanel();
                            dPanel.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
                            dPanel.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                            headerText = new TextBlock();
                            headerText.VerticalAlignment = System.Windows.VerticalAlignment.Bottom;
                            closeBtn = new UserControls.CloseButton(this);
                            closeBtn.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                            headerText.Text = "Take Snapshot  ";
                            headerText.Tag = UserControls.ActionType.TakeSnapShot;
                            dPanel.Children.Add(headerText);
                            dPanel.Children.Add(closeBtn);
                            // The tab item is likewise disposed at the end of its block, after it
                            // has been added to tabMaintain.
                            using (DisposableTabItem t101Tab = new DisposableTabItem())
                            {
                                t101Tab.Content = t101Loadobj;
                                t101Tab.Header = dPanel;
                                t101Tab.Visibility = System.Windows.Visibility.Visible;
                                t101Tab.IsSelected = true;
                                t101Tab.Name = "SnapShot";
                                t101Tab.Tag = UserControls.ActionType.TakeSnapShot;
                                tabMaintain.Items.Add(t101Tab);
                            }
                        }

                        break;
                    case TaskType.T301:
                        // Same steps for a new live compare task, again with an empty name and a
                        // using block around the settings.
                        _liveCompareSettings = LiveCompareSettings.CreateInstance("", TaskType.T301.ToString(), TaskManagerBase.TasksFolderPath);
                        using (_liveCompareSettings)
                        {
                            LiveCompare LC301Loadobj = new LiveCompare(_liveCompareSettings, false);
                            dPanel = new DockPanel();
                            dPanel.Background = System.Windows.Media.Brushes.Transparent;
                            dPanel.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
                            dPanel.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                            headerText = new TextBlock();
                            headerText.VerticalAlignment = System.Windows.VerticalAlignment.Bottom;

                            closeBtn = new UserControls.CloseButton(this);
                            // A one-unit left margin separates the close button from the title.
                            closeBtn.Margin = new System.Windows.Thickness(1, 0, 0, 0);
                            closeBtn.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                            headerText.Text = "Live Compare   ";
                            headerText.Tag = UserControls.ActionType.LiveCompare;
                            dPanel.Children.Add(headerText);
                            dPanel.Children.Add(closeBtn);
                            using (DisposableTabItem LC301Tab = new DisposableTabItem())
                            {
                                LC301Tab.Content = LC301Loadobj;
                                LC301Tab.Header = dPanel;
                                LC301Tab.Visibility = System.Windows.Visibility.Visible;
                                LC301Tab.IsSelected = true;
                                LC301Tab.Name = "LiveCompare";
                                LC301Tab.Tag = UserControls.ActionType.LiveCompare;
                                tabMaintain.Items.Add(LC301Tab);
                            }
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                // Logged under the name MainForm, unlike the other handlers in this class, which
                // log under MainWindow.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "LaunchNewTask", ex.Message);

            }


        }



        /// <summary>
        /// Event that is Raised during the menu item Click
        /// </summary>
        /// <param name="sender">Sender</param>
        /// <param name="e">Event Args</param>
        private void Menu_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Every click gives the same result: the home screen is shown and the main grid
                // hidden, and the clicked item is not inspected.
                HomeScreen.Visibility = Visibility.Visible;
                MainGrid.Visibility = Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "Menu_Click()", ex.Message);
            }
        }

    }
}
