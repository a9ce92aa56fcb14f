/*
 * Receives progress, runtime and completion calls from snapshot, live-compare and report task
 * runners over SignalR and mirrors them onto the WPF main window. Each hub method queues its work
 * on the UI thread through Application.Current.Dispatcher. When it needs task settings or
 * TaskHistory.xml, it reads them from the task history folder. It then updates runner controls,
 * task lists, notification panes and result tabs. SignalR makes a new hub object for each call, so
 * the static flags carry state between calls: they keep the wiring of End, Stop and Cancel buttons
 * to once per run, and the exit and cancel paths re-arm them.
 */
using Microsoft.AspNet.SignalR;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Xml;
using System.Xml.XPath;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Pages;
using Pelvera.SPInsight.UserControls;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight
{
    public class MyHub : Hub
    {
        /// <summary>
        /// Static one-time gate shared by the compare and report paths. The first
        /// ComapreCheckTaskRunner, CompareCheckTaskRunTime or ProgressStatus call that finds it
        /// true sets it false and does its setup: placing the runner control, filling names and
        /// attaching a click handler. Later calls skip that setup. CompareExit, the compare branch
        /// of ShowData and SnapshotBtnCancel_Click set it back to true, so the next run is wired
        /// again.
        /// </summary>
        public static bool CanAdd = true;

        /// <summary>
        /// True means the next CompareTaskRunnerStatus call on the Home window re-tags and rewires
        /// the compare End button; that call sets it false. CompareTaskRunnerExit and a confirmed
        /// endTaskButton_Click set it back to true, so each new compare run gets its button wired
        /// once.
        /// </summary>
        public static bool isLiveCompareCancelled = true;

        /// <summary>
        /// Gates the one-time attach of btCancel_Click to the report Stop button in
        /// ReportProgressStatus. btCancel_Click sets it back to true, and so does
        /// ProgressStatusExit for T106 to T111 with a nonzero job id, so the next report run wires
        /// the button again.
        /// </summary>
        public static bool isTaskNotificationNeedsRefresh = true;

        /// <summary>
        /// When true, the next ReportProgressStatus or ProgressStatusExit call rebuilds the
        /// running-task notifications through RefreshTaskNotification and clears it, so a burst of
        /// progress messages triggers one rebuild. ProgressStatusExit re-arms it when a T106 to
        /// T111 report with a nonzero job id finishes.
        /// </summary>
        public static bool isTaskRefreshNeeded = true;

        /// <summary>
        /// Makes Status, Progess and SnapShotTaskRuntime attach endTaskButton_Click to the snapshot
        /// runner's End button only once: the first of them that finds a matching task row sets it
        /// false and attaches the handler. No method in this class sets it back to true.
        /// </summary>
        public static bool SnapShotAdd = true;

        /// <summary>
        /// Task name copied from the loaded compare settings when a compare runner control is first
        /// wired. endTaskButton_Click parses the button Tag only while this or taskType is empty.
        /// Methods with a parameter of the same name, such as Status, Progess, Exit and ShowData,
        /// see the parameter, not this field.
        /// </summary>
        public static string taskName = "";

        /// <summary>
        /// Task type stored next to taskName by the same wiring code; an empty value also sends
        /// endTaskButton_Click down its Tag-parsing path.
        /// </summary>
        public static string taskType = "";

        /// <summary>
        /// Holds the source list type as text of the first site when that site's Scope equals 3,
        /// set during runner wiring. CompareTaskRunnerStatus for a runner control compares it with
        /// "Library" and "List" to pick which status panels to show. Nothing here clears it, so a
        /// later task with another scope keeps the earlier value.
        /// </summary>
        public static string ObjectType = "";

        public static TabItem SnapShotItem = null;

        public static bool SnapshotCanAdd = true;

        /// <summary>
        /// When true, the next CompareTaskRunnerRunTime or CompareTaskRunnerStatus call switches
        /// the admin tabs to index 1 and then 2 before clearing it. Setting SelectedIndex to its
        /// current value raises no selection change in WPF, so passing through 1 makes index 2
        /// newly selected even if it already was. CompareTaskRunnerExit and endTaskButton_Click
        /// also clear it.
        /// </summary>
        public static bool IsEditScheduleTaskRun = false;

        /// <summary>
        /// Instance flag read by btCancel_Click. The cancel work runs only while the flag is true
        /// and then sets it false, so further Stop clicks on that handler do nothing more.
        /// ReportReadyCancellation sets it true on the hub object that receives that call.
        /// </summary>
        public bool isReportCancelled = true;

        /// <summary>
        /// Job id of the report in progress, stored by ProgressStatus and ReportProgressStatus and
        /// used by btCancel_Click to pick the running-task entry to remove. As an instance field,
        /// the value btCancel_Click sees is the one on the hub object whose delegate was attached
        /// to the button.
        /// </summary>
        private int reportJobId;

        /// <summary>
        /// The End-button handler last attached by CompareTaskRunnerStatus. It is static so that a
        /// later call, made on a different hub object, can detach it before attaching its own. This
        /// leaves one handler from that path on the button.
        /// </summary>
        private static RoutedEventHandler compareEndHandler;

        /// <summary>
        /// Same role as compareEndHandler, for the report Stop button; ProgressStatus replaces it.
        /// </summary>
        private static RoutedEventHandler reportStopHandler;
        #region Live Compare
        /// <summary>
        /// Loads the compare settings from the history folder of the task found by name and type.
        /// TaskHistoryFolderPath, the history path from TaskHistoryBase and a "settings" folder are
        /// joined with backslashes; for a history path A under root R the folder is R\A\settings.
        /// TaskBase picks the settings file in that folder, and the XML is deserialized into
        /// LiveCompareSettings. Any exception is logged and null is returned; a null from
        /// deserialization is also returned as is.
        /// </summary>
        public LiveCompareSettings GetLiveCompareSettings(string taskName, string taskType)
        {
            LiveCompareSettings xSettings = null;
            try
            {
                TaskHistoryBase history = new TaskHistoryBase(taskName, taskType);
                string stringHistoryFilePath = history.GetHistoryPath(taskName, taskType);
                string stringTaskSettingsPath = Core.TaskManagerBase.TaskHistoryFolderPath + "\\" + stringHistoryFilePath + "\\" + "settings";
                string taskSettingsFilePath = TaskBase.GetTaskSettingsFile(taskName, stringTaskSettingsPath);
                xSettings = XmlSerializationManager<LiveCompareSettings>.Deserialize(taskSettingsFilePath);
                if (xSettings != null)
                {
                    // The folder is stored on the object before Read is called, so Read runs with
                    // TaskSettingsPath already set.
                    xSettings.TaskSettingsPath = stringTaskSettingsPath;
                    xSettings.Read();
                }
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(GetLiveCompareSettings), exp);
            }
            return xSettings;
        }

        /// <summary>
        /// Same lookup as the two-argument overload, except the history folder is the one
        /// TaskHistoryBase returns for the given jobId. A failure logs the message and stack trace
        /// instead of the exception object.
        /// </summary>
        public LiveCompareSettings GetLiveCompareSettings(string taskName, string taskType, string jobId)
        {
            LiveCompareSettings xSettings = null;
            try
            {
                TaskHistoryBase history = new TaskHistoryBase(taskName, taskType);
                string stringHistoryFilePath = history.GetHistoryPath(taskName, taskType, jobId);
                string stringTaskSettingsPath = Core.TaskManagerBase.TaskHistoryFolderPath + "\\" + stringHistoryFilePath + "\\" + "settings";
                string taskSettingsFilePath = TaskBase.GetTaskSettingsFile(taskName, stringTaskSettingsPath);
                xSettings = XmlSerializationManager<LiveCompareSettings>.Deserialize(taskSettingsFilePath);
                if (xSettings != null)
                {
                    xSettings.TaskSettingsPath = stringTaskSettingsPath;
                    xSettings.Read();
                }
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(GetLiveCompareSettings), exp.Message, exp.StackTrace);
            }
            return xSettings;
        }
        #endregion

        #region  SnapShot
        /// <summary>
        /// Snapshot counterpart of GetLiveCompareSettings that deserializes into TaskSettings. It
        /// has no try/catch, so a missing file or bad XML raises to the caller: endTaskButton_Click
        /// logs it, and the snapshot branch of ShowData catches it.
        /// </summary>
        public TaskSettings GetSnapShotSettings(string taskName, string taskType)
        {
            TaskSettings xSettings = null;
            TaskHistoryBase history = new TaskHistoryBase(taskName, taskType);
            string stringHistoryFilePath = history.GetHistoryPath(taskName, taskType);
            string stringTaskSettingsPath = Core.TaskManagerBase.TaskHistoryFolderPath + "\\" + stringHistoryFilePath + "\\" + "settings";
            string taskSettingsFilePath = TaskBase.GetTaskSettingsFile(taskName, stringTaskSettingsPath);
            xSettings = XmlSerializationManager<TaskSettings>.Deserialize(taskSettingsFilePath);
            if (xSettings != null)
            {
                xSettings.TaskSettingsPath = stringTaskSettingsPath;
                xSettings.Read();
            }
            return xSettings;
        }
        #endregion

        public XPathDocument GetHistoryFile(string taskName, string taskType, string jobId)
        {
            try
            {
                XPathDocument document;
                TaskHistoryBase history = new TaskHistoryBase(taskName, taskType);
                string stringHistoryFilePath = history.GetHistoryPath(taskName, taskType, jobId);
                string stringTaskHistoryFile = Core.TaskManagerBase.TaskHistoryFolderPath + "\\" + stringHistoryFilePath + "\\" + "TaskHistory.xml";
                // With DtdProcessing.Prohibit, a file that contains a DTD throws here, which ends
                // in the catch and a null result. With XmlResolver set to null, no external
                // resource is fetched while reading.
                using (XmlReader reader = XmlReader.Create(stringTaskHistoryFile, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
                {
                    document = new XPathDocument(reader);
                }
                return document;
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "GetHistoryFile", "History", exp.Message, exp.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Only forwards to the Hub base; none of the hub's own fields hold a disposable object.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        /// <summary>
        /// Same read as the jobId overload, but the history path is chosen by name and type alone;
        /// a failure logs only the message and returns null.
        /// </summary>
        public XPathDocument GetHistoryFile(string taskName, string taskType)
        {
            try
            {
                XPathDocument document;
                TaskHistoryBase history = new TaskHistoryBase(taskName, taskType);
                string stringHistoryFilePath = history.GetHistoryPath(taskName, taskType);
                string stringTaskHistoryFile = Core.TaskManagerBase.TaskHistoryFolderPath + "\\" + stringHistoryFilePath + "\\" + "TaskHistory.xml";
                using (XmlReader reader = XmlReader.Create(stringTaskHistoryFile, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
                {
                    document = new XPathDocument(reader);
                }
                return document;
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "GetHistoryFile", exp.Message);
                return null;
            }
        }

        /// <summary>
        /// Called by the compare runner with its elapsed and remaining time. The work is queued on
        /// the UI thread with Dispatcher.BeginInvoke, and the returned DispatcherOperation is
        /// awaited, so the hub call finishes after the delegate has run. It switches the admin
        /// CompareRunner to its runner panel and writes both times. Nothing happens if the admin
        /// control or its CompareRunner has not been created.
        /// </summary>
        public async Task CompareTaskRunnerRunTime(string ReportName, string TaskType, string Time, string TimeRemaining)
        {
            await Application.Current.Dispatcher.BeginInvoke(
           new Action(() =>
           {
               try
               {
                   // A main window that is not a Home gives null here. The member access on the
                   // next line then throws and the catch logs it, so the update is dropped instead
                   // of escaping the dispatcher delegate.
                   Home _home = Application.Current.MainWindow as Home;
                   if (_home.AdminControl != null && _home.AdminControl.CompareRunner != null)
                   {
                       if (IsEditScheduleTaskRun == true)
                       {
                           _home.AdminControl.AdminTabs.SelectedIndex = 1;
                           _home.AdminControl.AdminTabs.SelectedIndex = 2;
                           IsEditScheduleTaskRun = false;
                       }
                       _home.AdminControl.CompareRunner.SettingsPanel.Visibility = Visibility.Collapsed;
                       _home.AdminControl.CompareRunner.RunnerPanel.Visibility = Visibility.Visible;
                       _home.AdminControl.CompareRunner.ViewResultPanel.Visibility = Visibility.Collapsed;
                       _home.AdminControl.CompareRunner.RunTimeLabel.Content = Time;
                       _home.AdminControl.CompareRunner.TimeRemainingText.Text = TimeRemaining;
                   }
               }
               catch (Exception e)
               {
                   ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(CompareTaskRunnerRunTime), e);
               }
           }));
        }


        /// <summary>
        /// Applies one source or target progress message to the admin CompareRunner. _isSource
        /// picks which column of fields is written; the other column keeps its last values, so the
        /// overall bar is computed from the newest value of each side. On the first message after
        /// isLiveCompareCancelled was set, the End button is tagged and rewired.
        /// </summary>
        public async Task CompareTaskRunnerStatus(string TaskName, string TaskType, Core.Models.CompareTaskRunner compareTaskRunner)
        {
            await Application.Current.Dispatcher.BeginInvoke(
            new Action(() =>
            {
                try
                {
                    Home _home = Application.Current.MainWindow as Home;
                    if (_home.AdminControl != null && _home.AdminControl.CompareRunner != null)
                    {
                        if (IsEditScheduleTaskRun == true)
                        {
                            _home.AdminControl.AdminTabs.SelectedIndex = 1;
                            _home.AdminControl.AdminTabs.SelectedIndex = 2;
                            IsEditScheduleTaskRun = false;
                        }
                        _home.AdminControl.CompareRunner.TaskNameText.Text = TaskName;
                        if (_home.AdminControl.CompareRunner.CompareSettings != null)
                        {
                            _home.AdminControl.CompareRunner.CompareSettings.ButtonPanel.Visibility = Visibility.Collapsed;
                        }
                        _home.AdminControl.CompareRunner.SettingsPanel.Visibility = Visibility.Collapsed;
                        _home.AdminControl.CompareRunner.RunnerPanel.Visibility = Visibility.Visible;
                        _home.AdminControl.CompareRunner.ViewResultPanel.Visibility = Visibility.Collapsed;
                        // This block runs once per compare run. The flag is cleared first, and the
                        // Tag gets "name,type" for endTaskButton_Click to split. The previous
                        // handler from this path is detached before the new one is attached, so
                        // starting several runs does not stack handlers.
                        if (isLiveCompareCancelled == true)
                        {
                            isLiveCompareCancelled = false;
                            _home.AdminControl.CompareRunner.TaskEndButton.Tag = TaskName + "," + TaskType;
                            if (compareEndHandler != null)
                            {
                                _home.AdminControl.CompareRunner.TaskEndButton.Click -= compareEndHandler;
                            }
                            // The delegate is bound to this hub object, so the Clients used inside
                            // endTaskButton_Click belong to this object, and the button keeps the
                            // object alive.
                            compareEndHandler = this.endTaskButton_Click;
                            _home.AdminControl.CompareRunner.TaskEndButton.Click += compareEndHandler;
                        }
                        if (compareTaskRunner._isSource == true)
                        {
                            _home.AdminControl.CompareRunner.SourceSiteText.Text = compareTaskRunner._siteText;
                            _home.AdminControl.CompareRunner.SourceStatusText.Text = compareTaskRunner._siteStatus;
                            _home.AdminControl.CompareRunner.SourceProgressBar.Value = compareTaskRunner._siteProgress;

                            _home.AdminControl.CompareRunner.SourceItemsToProcessText.Text = compareTaskRunner._siteItemsToProcess;
                            _home.AdminControl.CompareRunner.SourceItemsProcessedText.Text = compareTaskRunner._siteItemsProcessed;
                            _home.AdminControl.CompareRunner.SourceItemsRemainingText.Text = compareTaskRunner._siteItemsRemaining;

                            _home.AdminControl.CompareRunner.SourceListsToProcessText.Text = compareTaskRunner._listToProcess;
                            _home.AdminControl.CompareRunner.SourceListsProcessedText.Text = compareTaskRunner._listProcessed;
                            _home.AdminControl.CompareRunner.SourceListsRemainingText.Text = compareTaskRunner._listRemaining;

                            _home.AdminControl.CompareRunner.SourceListItemsToProcessText.Text = compareTaskRunner._listItemsToProcess;
                            _home.AdminControl.CompareRunner.SourceListItemsProcessedText.Text = compareTaskRunner._listItemsProcessed;
                            _home.AdminControl.CompareRunner.SourceListItemsRemainingText.Text = compareTaskRunner._listItemsRemaining;

                            // Once a side reports "Completed", its per-item counts are blanked
                            // while the list and list-item counts written above stay visible. The
                            // status match is exact and case-sensitive.
                            if (compareTaskRunner._siteStatus == "Completed")
                            {
                                _home.AdminControl.CompareRunner.SourceItemsToProcessText.Text = "";
                                _home.AdminControl.CompareRunner.SourceItemsProcessedText.Text = "";
                                _home.AdminControl.CompareRunner.SourceItemsRemainingText.Text = "";
                            }
                        }
                        else
                        {
                            _home.AdminControl.CompareRunner.TargetSiteText.Text = compareTaskRunner._siteText;
                            _home.AdminControl.CompareRunner.TargetStatusText.Text = compareTaskRunner._siteStatus;
                            _home.AdminControl.CompareRunner.TargetProgressBar.Value = compareTaskRunner._siteProgress;

                            _home.AdminControl.CompareRunner.TargetItemsToProcessText.Text = compareTaskRunner._siteItemsToProcess.ToString();
                            _home.AdminControl.CompareRunner.TargetItemsProcessedText.Text = compareTaskRunner._siteItemsProcessed.ToString();
                            _home.AdminControl.CompareRunner.TargetItemsRemainingText.Text = compareTaskRunner._siteItemsRemaining.ToString();

                            _home.AdminControl.CompareRunner.TargetListsToProcessText.Text = compareTaskRunner._listToProcess;
                            _home.AdminControl.CompareRunner.TargetListsProcessedText.Text = compareTaskRunner._listProcessed;
                            _home.AdminControl.CompareRunner.TargetListsRemainingText.Text = compareTaskRunner._listRemaining;

                            _home.AdminControl.CompareRunner.TargetListItemsToProcessText.Text = compareTaskRunner._listItemsToProcess;
                            _home.AdminControl.CompareRunner.TargetListItemsProcessedText.Text = compareTaskRunner._listItemsProcessed;
                            _home.AdminControl.CompareRunner.TargetListItemsRemainingText.Text = compareTaskRunner._listItemsRemaining;
                            if (compareTaskRunner._siteStatus == "Completed")
                            {
                                _home.AdminControl.CompareRunner.TargetItemsToProcessText.Text = "";
                                _home.AdminControl.CompareRunner.TargetItemsProcessedText.Text = "";
                                _home.AdminControl.CompareRunner.TargetItemsRemainingText.Text = "";
                            }
                        }
                        // Overall progress is the mean of both bars, rounded by Convert.ToInt32,
                        // which rounds halves to the even number. Source 80 and target 45 give 125
                        // / 2 = 62.5, shown as 62; a total of 127 gives 63.5, shown as 64.
                        double percentage = _home.AdminControl.CompareRunner.SourceProgressBar.Value + _home.AdminControl.CompareRunner.TargetProgressBar.Value;
                        _home.AdminControl.CompareRunner.OverallProgressBar.Value = Convert.ToInt32(percentage / 2);
                        _home.AdminControl.CompareRunner.PercentageText.Text = _home.AdminControl.CompareRunner.OverallProgressBar.Value.ToString() + "%";
                    }
                }
                catch (Exception e)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(CompareTaskRunnerStatus), e);
                }
            }));
        }

        /// <summary>
        /// Handles the end of a live compare by resetting the runner display and building the
        /// result view for the given job ids. The lambda is async but passed as an Action, so it
        /// runs as async void. The awaited BeginInvoke completes once the lambda reaches its first
        /// await that does not finish at once, and the rest continues later on the UI thread, still
        /// inside the lambda's own try/catch.
        /// </summary>
        public async Task CompareTaskRunnerExit(string TaskName, List<int> jobId, string TaskType)
        {
            // The flags are reset before any UI work, so a status message arriving in the meantime
            // rewires the End button, and the edit-schedule tab switch is not repeated.
            isLiveCompareCancelled = true;
            IsEditScheduleTaskRun = false;
            await Application.Current.Dispatcher.BeginInvoke(
            new Action(async () =>
            {
                try
                {
                    Home _home = Application.Current.MainWindow as Home;
                    try
                    {
                        // Reads the running-task list and updates the first notifier badge: a
                        // positive count is written to it, and zero hides it. These updates are
                        // queued back onto the dispatcher and awaited, so they run after the
                        // current dispatcher work yields. A failure here is logged, and the rest
                        // of the exit still runs.
                        RunningTasksDetails TasksDetailsList = RunningTasksDetails.CreateInstance(false);
                        if (TasksDetailsList != null)
                        {
                            int count = TasksDetailsList.TasksDetailsList.Count;
                            if (count > 0)
                            {
                                await Application.Current.Dispatcher.BeginInvoke(new Action(() => { _home.Notifier[0].TaskCount = count; }));
                            }
                            else
                            {
                                await Application.Current.Dispatcher.BeginInvoke(new Action(() => { _home.Notifier[0].Visible = Visibility.Collapsed; }));
                            }
                        }
                    }
                    catch (Exception exp)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(ProgressStatusExit), exp);
                    }
                    // The runner fields go back to their idle look: counts and site names blank,
                    // both bars at 0 and the status texts "status". Then the runner's own
                    // ResetProgress is called.
                    if (_home.AdminControl != null && _home.AdminControl.CompareRunner != null)
                    {
                        _home.AdminControl.CompareRunner.SourceItemsToProcessText.Text = "";
                        _home.AdminControl.CompareRunner.SourceItemsProcessedText.Text = "";
                        _home.AdminControl.CompareRunner.SourceItemsRemainingText.Text = "";
                        _home.AdminControl.CompareRunner.TargetItemsToProcessText.Text = "";
                        _home.AdminControl.CompareRunner.TargetItemsProcessedText.Text = "";
                        _home.AdminControl.CompareRunner.TargetItemsRemainingText.Text = "";
                        _home.AdminControl.CompareRunner.SourceProgressBar.Value = 0;
                        _home.AdminControl.CompareRunner.TargetProgressBar.Value = 0;
                        _home.AdminControl.CompareRunner.SourceStatusText.Text = "status";
                        _home.AdminControl.CompareRunner.TargetStatusText.Text = "status";
                        _home.AdminControl.CompareRunner.SourceSiteText.Text = "";
                        _home.AdminControl.CompareRunner.TargetSiteText.Text = "";
                        _home.AdminControl.CompareRunner.ResetProgress();

                        List<TreeViewItemData> treeNodes = null;
                        List<TreeViewItemData> TempTreeViewItem = null;
                        List<InventorySettings> inventoryModel = new List<InventorySettings>();
                        string content = "";
                        string jobIds = "";
                        // jobIds becomes a comma-separated list for CompareViewResult. For
                        // example, [12, 15] gives "12,15," and TrimEnd removes the last comma,
                        // giving "12,15"; an empty list gives "".
                        foreach (int job in jobId)
                        {
                            jobIds = jobIds + job + ",";
                        }
                        jobIds = jobIds.TrimEnd(',');

                        // Settings and history are loaded with the overloads that take no job id,
                        // so the history folder is the one TaskHistoryBase picks for the name and
                        // type alone. A null from either one skips building the result view,
                        // leaving only the reset above.
                        LiveCompareSettings model = GetLiveCompareSettings(TaskName, TaskType);
                        if (model != null)
                        {
                            XPathDocument document = GetHistoryFile(TaskName, TaskType);
                            if (document != null)
                            {
                                XPathNavigator navigator = document.CreateNavigator();
                                int index = 0;
                                // Makes one InventorySettings per job id, pairing job i with
                                // SiteDetails[i] for scope and URL. SiteDetails therefore needs at
                                // least as many entries as jobId; otherwise the index throws and
                                // the outer catch logs it. All entries share the history's
                                // StartTime, which Convert.ToDateTime parses with the current
                                // culture.
                                foreach (int job in jobId)
                                {
                                    InventorySettings tempmodel = new InventorySettings();
                                    tempmodel.UniqueId = Convert.ToInt32(job);
                                    tempmodel.TaskStarted = Convert.ToDateTime(navigator.SelectSingleNode(@"//TaskHistory/@StartTime").Value);
                                    tempmodel.TaskName = model.TaskName;
                                    tempmodel.Scope = model.SiteDetails[index].SourceSite.Scope;
                                    tempmodel.JobType = model.TaskType;
                                    tempmodel.NodeText = model.SiteDetails[index].SourceSite.URL;
                                    inventoryModel.Add(tempmodel);
                                    index++;
                                }
                                // Only a first site with Scope 3 sets content to its list type.
                                // Any other scope leaves content empty, which selects the site
                                // tree below.
                                if (model.SiteDetails[0].SourceSite.Scope == 3)
                                {
                                    content = model.SiteDetails[0].SourceSite.ListType.ToString();
                                }

                                // The grid gets the inventory rows and the CompareRunner as its
                                // owner. The tree control wraps the grid and is later inserted as
                                // the first child of the grid's control part, so tree and grid
                                // show together.
                                TreeListView tempTreeGridView = new TreeListView(inventoryModel, _home.AdminControl.CompareRunner);
                                TreeViewUserControl tempTreeView = new TreeViewUserControl(tempTreeGridView);
                                // For a "Library" or "List" type, the tree has a single "List and
                                // Library" root whose children Home.AddListTreeViewItems fills
                                // from the first site. Otherwise a "Site" root gets the items that
                                // Home.AddSiteTreeViewItems puts into a list. Both roots start
                                // expanded.
                                if (content == "Library" || content == "List")
                                {
                                    TreeViewItemData tempRootV1Node = new TreeViewItemData();
                                    tempRootV1Node.Title = "List and Library";
                                    tempRootV1Node.Image = @"../Images/" + "itgen.png";
                                    tempRootV1Node.TreeViewItemType = SPTreeNodeType.SharePointList;
                                    tempRootV1Node.Expand = true;
                                    tempRootV1Node.Children = new System.Collections.ObjectModel.ObservableCollection<TreeViewItemData>();
                                    _home.AddListTreeViewItems(ref tempRootV1Node, model.SiteDetails[0]);
                                    treeNodes = new List<TreeViewItemData>();
                                    treeNodes.Add(tempRootV1Node);
                                }
                                else
                                {
                                    TreeViewItemData siteNode = new TreeViewItemData();
                                    siteNode.Image = @"/Images/SharePointFoundation16.png";
                                    siteNode.Title = "Site";
                                    siteNode.TreeViewItemType = SPTreeNodeType.Site;
                                    siteNode.Expand = true;
                                    TempTreeViewItem = new List<TreeViewItemData>();
                                    _home.AddSiteTreeViewItems(ref TempTreeViewItem, model.SiteDetails[0]);
                                    siteNode.Children = new System.Collections.ObjectModel.ObservableCollection<TreeViewItemData>(TempTreeViewItem);
                                    treeNodes = new List<TreeViewItemData>();
                                    treeNodes.Add(siteNode);
                                }
                                // Clearing ItemsSource before setting it and then calling
                                // Items.Refresh makes the TreeView rebuild its items from the new
                                // list.
                                tempTreeView.treeViewItems.ItemsSource = null;
                                tempTreeView.treeViewItems.ItemsSource = treeNodes;
                                tempTreeView.treeViewItems.Items.Refresh();
                                tempTreeGridView.treeGridViewControlPart.Children.Insert(0, tempTreeView);
                                // The result is shown in this order: the second result tab is
                                // selected and a CompareViewResult is made for the joined job ids.
                                // The tree grid becomes its first child, and the runner panel
                                // gives way to the settings panel. Finally the frame navigates to
                                // the result and Home's result panel is made visible.
                                _home.AdminControl.CompareRunner.ResultTabs.SelectedIndex = 1;
                                _home.AdminControl.CompareRunner.CompareResult = new CompareViewResult(_home.AdminControl.CompareRunner, TaskName, TaskType, jobIds);
                                _home.AdminControl.CompareRunner.CompareResult.ResultPanel.Children.Insert(0, tempTreeGridView);
                                _home.AdminControl.CompareRunner.SettingsPanel.Visibility = Visibility.Visible;
                                _home.AdminControl.CompareRunner.RunnerPanel.Visibility = Visibility.Collapsed;
                                _home.AdminControl.CompareRunner.ResultFrame.Navigate(_home.AdminControl.CompareRunner.CompareResult);
                                _home.CompareResultPanel.Visibility = Visibility.Visible;
                            }
                        }
                    }
                }
                catch (Exception exp)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(CompareTaskRunnerExit), exp.Message, exp.StackTrace);
                }
            }));
            // Set again after the awaited dispatch; because the lambda runs as async void, this
            // line can run before the result view is finished.
            isLiveCompareCancelled = true;
        }

        /// <summary>
        /// Finds the CompareTaskRunner control for one compare tab and forwards a status message to
        /// it. A LiveCompare tab reuses the control at RunnerPanel.Children[0] when there is one
        /// and creates a new control otherwise. A tab whose content is itself a CompareTaskRunner
        /// uses that control, and any other content ends the call. The settings-driven setup runs
        /// only while CanAdd is true, and the status is applied only when the tab's task name
        /// equals TaskName.
        /// </summary>
        public void ComapreCheckTaskRunner(TabItem tempItem, string TaskName, string TaskType, Core.Models.CompareTaskRunner compareTaskRunner)
        {
            UserControls.CompareTaskRunner tempcomparetaskrunner = null;
            LiveCompare temp = null;
            if (tempItem != null && tempItem.Content != null)
            {
                if (tempItem.Content is LiveCompare)
                {
                    temp = tempItem.Content as LiveCompare;
                    if (temp.RunnerPanel.Children.Count > 0)
                    {
                        if (temp.RunnerPanel.Children[0] is UserControls.CompareTaskRunner)
                        {
                            tempcomparetaskrunner = temp.RunnerPanel.Children[0] as UserControls.CompareTaskRunner;
                        }
                        else
                        {
                            tempcomparetaskrunner = new UserControls.CompareTaskRunner();
                        }
                    }
                    else
                    {
                        tempcomparetaskrunner = new UserControls.CompareTaskRunner();
                    }
                }
                else if (tempItem.Content is UserControls.CompareTaskRunner)
                {
                    tempcomparetaskrunner = tempItem.Content as UserControls.CompareTaskRunner;
                }
                if (tempcomparetaskrunner != null)
                {
                    if (tempItem.Content is LiveCompare)
                    {
                        // First wiring for a LiveCompare tab: the settings panel is hidden, and
                        // RunnerPanel is emptied and given the runner control. Name, description,
                        // ObjectType, the static taskName and taskType, and the End-button Tag and
                        // handler all come from the loaded settings. When CanAdd is already false,
                        // a newly created control is not placed in RunnerPanel.
                        if (CanAdd)
                        {
                            CanAdd = false;
                            temp.SettingsPanel.Visibility = Visibility.Collapsed;
                            temp.RunnerPanel.Visibility = Visibility.Visible;
                            temp.RunnerPanel.Children.Clear();
                            temp.RunnerPanel.Children.Insert(0, tempcomparetaskrunner);
                            // Loaded with the two-argument overload. A null result or an empty
                            // SiteDetails makes the following lines throw, which the catch in
                            // CompareStatus logs.
                            LiveCompareSettings dd = GetLiveCompareSettings(TaskName, TaskType);
                            tempcomparetaskrunner.TaskNameText.Text = dd.TaskName;
                            tempcomparetaskrunner.DescriptionText.Text = dd.Description;
                            if (dd.SiteDetails[0].SourceSite.Scope == 3)
                            {
                                ObjectType = dd.SiteDetails[0].SourceSite.ListType.ToString();
                            }
                            taskName = dd.TaskName;
                            taskType = dd.TaskType;
                            tempcomparetaskrunner.TaskEndButton.Tag = taskName + "," + taskType;
                            tempcomparetaskrunner.TaskEndButton.Click += new RoutedEventHandler(endTaskButton_Click);

                        }
                    }
                    else
                    {
                        // Same setup for a tab whose content is the runner control itself, without
                        // the panel changes, since the control is already the tab's content.
                        if (CanAdd)
                        {
                            CanAdd = false;
                            LiveCompareSettings dd = GetLiveCompareSettings(TaskName, TaskType);
                            tempcomparetaskrunner.TaskNameText.Text = dd.TaskName;
                            tempcomparetaskrunner.DescriptionText.Text = dd.Description;
                            if (dd.SiteDetails[0].SourceSite.Scope == 3)
                            {
                                ObjectType = dd.SiteDetails[0].SourceSite.ListType.ToString();
                            }
                            taskName = dd.TaskName;
                            taskType = dd.TaskType;
                            tempcomparetaskrunner.TaskEndButton.Tag = taskName + "," + taskType;
                            tempcomparetaskrunner.TaskEndButton.Click += new RoutedEventHandler(endTaskButton_Click);
                        }
                    }
                    // The name test uses LiveCompare.TaskName for a LiveCompare tab and the
                    // control's own TaskName otherwise. A tab for another task gets no status
                    // update, even though the one-time setup above may have run for it.
                    if (temp != null)
                    {
                        if (temp.TaskName == TaskName)
                        {
                            CompareTaskRunnerStatus(tempcomparetaskrunner, compareTaskRunner);
                        }
                    }
                    else
                    {
                        if (tempcomparetaskrunner.TaskName == TaskName)
                        {
                            CompareTaskRunnerStatus(tempcomparetaskrunner, compareTaskRunner);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes one progress message into a runner control. Item counts get the step name
        /// appended: _siteItemsToProcess "40" with _name "List Views" shows "40 List Views". The
        /// step name also decides which status panel gets a tick image in its first slot, and the
        /// overall bar is recomputed from both sides. A null control makes the call do nothing.
        /// </summary>
        public void CompareTaskRunnerStatus(UserControls.CompareTaskRunner TaskRunner, Core.Models.CompareTaskRunner compareTaskRunner)
        {
            if (TaskRunner != null)
            {
                if (compareTaskRunner._isSource == true)
                {
                    TaskRunner.SourceSiteText.Text = compareTaskRunner._siteText;
                    TaskRunner.SourceStatusText.Text = compareTaskRunner._siteStatus;
                    TaskRunner.SourceProgressBar.Value = compareTaskRunner._siteProgress;

                    TaskRunner.SourceItemsToProcessText.Text = compareTaskRunner._siteItemsToProcess + " " + compareTaskRunner._name;
                    TaskRunner.SourceItemsProcessedText.Text = compareTaskRunner._siteItemsProcessed + " " + compareTaskRunner._name;
                    TaskRunner.SourceItemsRemainingText.Text = compareTaskRunner._siteItemsRemaining + " " + compareTaskRunner._name;
                    if (compareTaskRunner._siteStatus == "Completed")
                    {
                        TaskRunner.SourceItemsToProcessText.Text = "";
                        TaskRunner.SourceItemsProcessedText.Text = "";
                        TaskRunner.SourceItemsRemainingText.Text = "";
                    }
                }
                else
                {
                    TaskRunner.TargetSiteText.Text = compareTaskRunner._siteText;
                    TaskRunner.TargetStatusText.Text = compareTaskRunner._siteStatus;
                    TaskRunner.TargetProgressBar.Value = compareTaskRunner._siteProgress;

                    TaskRunner.TargetItemsToProcessText.Text = compareTaskRunner._siteItemsToProcess + " " + compareTaskRunner._name;
                    TaskRunner.TargetItemsProcessedText.Text = compareTaskRunner._siteItemsProcessed + " " + compareTaskRunner._name;
                    TaskRunner.TargetItemsRemainingText.Text = compareTaskRunner._siteItemsRemaining + " " + compareTaskRunner._name;

                    if (compareTaskRunner._siteStatus == "Completed")
                    {
                        TaskRunner.TargetItemsToProcessText.Text = "";
                        TaskRunner.TargetItemsProcessedText.Text = "";
                        TaskRunner.TargetItemsRemainingText.Text = "";
                    }
                }
                // List and library compares show the per-step panels for content types, event
                // receivers, columns, forms, custom actions, views, workflows, permissions and
                // metadata, plus the overall panel. Any other ObjectType, including the empty
                // default, shows only the list, content types and overall panels.
                if (ObjectType == "Library" || ObjectType == "List")
                {
                    TaskRunner.ContentTypesStatusPanel.Visibility = Visibility.Visible;

                    TaskRunner.EventReceiversStatusPanel.Visibility = Visibility.Visible;
                    TaskRunner.ColumnsStatusPanel.Visibility = Visibility.Visible;
                    TaskRunner.FormsStatusPanel.Visibility = Visibility.Visible;
                    TaskRunner.CustomActionsStatusPanel.Visibility = Visibility.Visible;

                    TaskRunner.ViewsStatusPanel.Visibility = Visibility.Visible;


                    TaskRunner.WorkflowsStatusPanel.Visibility = Visibility.Visible;
                    TaskRunner.PermissionsStatusPanel.Visibility = Visibility.Visible;
                    TaskRunner.MetadataStatusPanel.Visibility = Visibility.Visible;
                    TaskRunner.OverallStatusPanel.Visibility = Visibility.Visible;
                }
                else
                {
                    TaskRunner.ListStatusPanel.Visibility = Visibility.Visible;
                    TaskRunner.ContentTypesStatusPanel.Visibility = Visibility.Visible;
                    TaskRunner.OverallStatusPanel.Visibility = Visibility.Visible;
                }
                // Tick image sized 16 by 16 with a bottom margin of 5, used by the single-panel
                // step branches and by the overall panel below. A WPF element can sit in only one
                // parent panel at a time.
                Image tempImages = new Image();
                Uri tempUrl = new Uri(@"/DockitSPMgr;component/Images/TickIcon.png", UriKind.Relative);
                tempImages.Source = new System.Windows.Media.Imaging.BitmapImage(tempUrl);
                tempImages.Width = 16;
                tempImages.Height = 16;
                tempImages.Margin = new Thickness(0, 0, 0, 5);
                // Each step replaces whatever is first in its panel with a tick; a panel with no
                // children is left alone. _name is matched exactly, and for "List" and "List
                // Content Metadata" also with one leading space.
                if (compareTaskRunner._name == " List" || compareTaskRunner._name == "List")
                {
                    // This branch builds its own image, so tempImages is not placed in any panel
                    // by it.
                    Image tempImages1 = new Image();
                    Uri tempUrl1 = new Uri(@"/DockitSPMgr;component/Images/TickIcon.png", UriKind.Relative);
                    tempImages1.Source = new System.Windows.Media.Imaging.BitmapImage(tempUrl1);
                    tempImages1.Width = 16;
                    tempImages1.Height = 16;
                    tempImages1.Margin = new Thickness(0, 0, 0, 5);

                    if (TaskRunner.ListStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.ListStatusPanel.Children.RemoveAt(0);
                        TaskRunner.ListStatusPanel.Children.Insert(0, tempImages1);
                    }

                }
                else if (compareTaskRunner._name == "List ContentTypes")
                {
                    if (TaskRunner.ContentTypesStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.ContentTypesStatusPanel.Children.RemoveAt(0);
                        TaskRunner.ContentTypesStatusPanel.Children.Insert(0, tempImages);
                    }
                }
                else if (compareTaskRunner._name == "Event Receivers")
                {
                    if (TaskRunner.EventReceiversStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.EventReceiversStatusPanel.Children.RemoveAt(0);
                        TaskRunner.EventReceiversStatusPanel.Children.Insert(0, tempImages);
                    }
                }
                else if (compareTaskRunner._name == "List Columns")
                {
                    if (TaskRunner.ColumnsStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.ColumnsStatusPanel.Children.RemoveAt(0);
                        TaskRunner.ColumnsStatusPanel.Children.Insert(0, tempImages);
                    }
                }
                else if (compareTaskRunner._name == "List Forms")
                {
                    if (TaskRunner.FormsStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.FormsStatusPanel.Children.RemoveAt(0);
                        TaskRunner.FormsStatusPanel.Children.Insert(0, tempImages);
                    }
                }
                else if (compareTaskRunner._name == "User CustomActions")
                {
                    if (TaskRunner.CustomActionsStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.CustomActionsStatusPanel.Children.RemoveAt(0);
                        TaskRunner.CustomActionsStatusPanel.Children.Insert(0, tempImages);
                    }
                }
                else if (compareTaskRunner._name == "List Views")
                {
                    if (TaskRunner.ViewsStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.ViewsStatusPanel.Children.RemoveAt(0);
                        TaskRunner.ViewsStatusPanel.Children.Insert(0, tempImages);
                    }
                }
                else if (compareTaskRunner._name == "Workflow Associations")
                {
                    if (TaskRunner.WorkflowsStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.WorkflowsStatusPanel.Children.RemoveAt(0);
                        TaskRunner.WorkflowsStatusPanel.Children.Insert(0, tempImages);
                    }
                }
                else if (compareTaskRunner._name == "List Permissions")
                {
                    if (TaskRunner.PermissionsStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.PermissionsStatusPanel.Children.RemoveAt(0);
                        TaskRunner.PermissionsStatusPanel.Children.Insert(0, tempImages);
                    }
                }
                else if (compareTaskRunner._name == " List Content Metadata" || compareTaskRunner._name == "List Content Metadata")
                {
                    Image tempMetadataImages1 = new Image();
                    Uri tempMetadataUrl1 = new Uri(@"/DockitSPMgr;component/Images/TickIcon.png", UriKind.Relative);
                    tempMetadataImages1.Source = new System.Windows.Media.Imaging.BitmapImage(tempMetadataUrl1);
                    tempMetadataImages1.Width = 16;
                    tempMetadataImages1.Height = 16;
                    tempMetadataImages1.Margin = new Thickness(0, 0, 0, 5);

                    // The metadata step ticks two panels, content types and metadata. A WPF
                    // element can have only one parent, so each panel gets its own new Image.
                    if (TaskRunner.ContentTypesStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.ContentTypesStatusPanel.Children.RemoveAt(0);
                        TaskRunner.ContentTypesStatusPanel.Children.Insert(0, tempMetadataImages1);
                    }

                    Image tempMetadata1Images = new Image();
                    Uri tempMetadata1Url = new Uri(@"/DockitSPMgr;component/Images/TickIcon.png", UriKind.Relative);
                    tempMetadata1Images.Source = new System.Windows.Media.Imaging.BitmapImage(tempMetadata1Url);
                    tempMetadata1Images.Width = 16;
                    tempMetadata1Images.Height = 16;
                    tempMetadata1Images.Margin = new Thickness(0, 0, 0, 5);

                    if (TaskRunner.MetadataStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.MetadataStatusPanel.Children.RemoveAt(0);
                        TaskRunner.MetadataStatusPanel.Children.Insert(0, tempMetadata1Images);
                    }
                }
                // Overall is the mean of both bars, rounded half to even. The overall tick appears
                // only when that mean rounds to 100 and some progress exists. Bars of 100 and 99
                // give 199 / 2 = 99.5, which rounds to 100 and shows the tick; 100 and 98 give 99
                // and no tick.
                double percentage = TaskRunner.SourceProgressBar.Value + TaskRunner.TargetProgressBar.Value;
                TaskRunner.OverallProgressBar.Value = Convert.ToInt32(percentage / 2);
                if (percentage > 0 && TaskRunner.OverallProgressBar.Value == 100)
                {
                    if (TaskRunner.OverallStatusPanel.Children.Count > 0)
                    {
                        TaskRunner.OverallStatusPanel.Children.RemoveAt(0);
                        TaskRunner.OverallStatusPanel.Children.Insert(0, tempImages);
                    }
                }
                TaskRunner.PercentageText.Text = TaskRunner.OverallProgressBar.Value.ToString() + "%";
            }
        }

        /// <summary>
        /// Handler for the End buttons of the compare and snapshot runners. After the user confirms
        /// through Home.CloseAction, the cancel flags are reset and the caller's client gets
        /// applicationExit. The result view is built here only when the static taskName or taskType
        /// is empty. In that case the names come from the button's "name,type" Tag, the JobId
        /// attribute of TaskHistory.xml is split on commas, and parts made only of digits are
        /// parsed and passed to CompareTaskRunnerExit. As async void, it catches its exceptions
        /// inside.
        /// </summary>
        public async void endTaskButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                string[] EndTaskValue;
                string tempTaskName = "";
                string temptaskType = "";
                Button button = sender as Button;
                Home _home = (Home)Application.Current.MainWindow;

                // Any answer other than Yes leaves every flag and the running task untouched.
                if (_home.CloseAction("Are you sure that you want to end the task?") != MessageBoxResult.Yes)
                {
                    return;
                }
                else
                {
                    isLiveCompareCancelled = true;
                    IsEditScheduleTaskRun = false;
                    Clients.Caller.applicationExit("");
                    if (taskName == "" || taskType == "")
                    {
                        // A Tag of "Name,Type" splits into the name "Name" and the type "Type". An
                        // empty Tag leaves both names empty.
                        string Key = button.Tag.ToString();
                        if (Key != "")
                        {
                            EndTaskValue = Key.ToString().Split(',');
                            if (EndTaskValue.Count() > 0)
                            {
                                tempTaskName = EndTaskValue[0];
                                temptaskType = EndTaskValue[1];
                            }
                        }

                        GetSnapShotSettings(tempTaskName, temptaskType);
                        XPathDocument document = GetHistoryFile(tempTaskName, temptaskType);
                        XPathNavigator navigator = document.CreateNavigator();
                        // A JobId of "12,15,a7" yields [12, 15], because "a7" fails the all-digits
                        // test and is left out.
                        string jobId = navigator.SelectSingleNode(@"//TaskHistory/@JobId").Value;
                        List<string> myList = jobId.Split(',').ToList();
                        await CompareTaskRunnerExit(tempTaskName, myList.Where(m => m.All(char.IsDigit)).Select(m => int.Parse(m)).ToList(), temptaskType);
                    }
                }
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(endTaskButton_Click), exp);
            }

        }

        /// <summary>
        /// Snapshot status message. It finds the task row in the main window's task list, marks it
        /// as running and stores the status text. It then mirrors name, description, status and
        /// progress into the snapshot runner. The row is the last one whose TaskName matches, so
        /// with duplicate names the most recently added row is updated. A null DataContext gives an
        /// empty list, and nothing changes.
        /// </summary>
        public async Task Status(string taskName, string status)
        {
            await Application.Current.Dispatcher.BeginInvoke(
            new Action(() =>
            {
                try
                {
                    List<TaskStatusMonitor> taskStatusList = null;
                    MainWindow _mainwindow = (MainWindow)Application.Current.MainWindow;
                    _mainwindow.MyProfile_Copy.Visibility = Visibility.Visible;
                    _mainwindow.LogoPanel.Visibility = Visibility.Visible;
                    _mainwindow.PropertiesSplitter_Copy.Visibility = Visibility.Visible;
                    _mainwindow.TasksPanel.Visibility = Visibility.Visible;
                    // DataContext is read as a List<TaskStatusMonitor>. Any other type makes the
                    // as-cast give null, and the Where call then throws into the catch.
                    if (_mainwindow.TaskListControl.DataContext != null)
                    {
                        taskStatusList = _mainwindow.TaskListControl.DataContext as List<TaskStatusMonitor>;
                    }
                    else
                    {
                        taskStatusList = new List<TaskStatusMonitor>();
                    }
                    var runningTask = taskStatusList.Where(m => m.TaskName == taskName).Select(m => m).LastOrDefault();
                    if (runningTask != null)
                    {
                        runningTask.TickIcon = "../Images/TickIcon.png";
                        runningTask.FG = "#2b579a";
                        // Status is made visible only while Completed is not "Visible", so a late
                        // message does not bring back the running marker on a row that Exit has
                        // marked finished.
                        if (runningTask.Completed != "Visible")
                        {
                            runningTask.Status = "Visible";
                        }
                        runningTask.StatusText = status;
                        // Items.Refresh makes the list redraw its rows from the modified objects;
                        // DataContext is then set again to the same list.
                        _mainwindow.TaskListControl.Items.Refresh();
                        _mainwindow.TaskListControl.DataContext = taskStatusList;
                        _mainwindow._snaphotRunner.ProgressBar.Visibility = Visibility.Visible;
                        _mainwindow._snaphotRunner.NameText.Text = taskName;
                        _mainwindow._snaphotRunner.DescriptionText.Text = runningTask.TaskDescription;
                        _mainwindow._snaphotRunner.StatusText.Text = runningTask.StatusText;
                        _mainwindow._snaphotRunner.ProgressBar.Value = Convert.ToDouble(runningTask.ProgressValue);



                        if (SnapShotAdd)
                        {
                            SnapShotAdd = false;

                            _mainwindow._snaphotRunner.TaskEndButton.Click += new RoutedEventHandler(endTaskButton_Click);
                        }
                    }
                }
                catch (Exception e)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(Status), e);
                }
            }));
        }

        /// <summary>
        /// Same flow as Status, but it stores the new progress as text: 42 becomes "42" on the row
        /// and 42.0 on the runner bar. The status text shown is whatever the row last got from
        /// Status.
        /// </summary>
        public async Task Progess(string taskName, int progress)
        {
            await Application.Current.Dispatcher.BeginInvoke(
            new Action(() =>
            {
                try
                {
                    List<TaskStatusMonitor> taskStatusList = null;
                    MainWindow _mainwindow = (MainWindow)Application.Current.MainWindow;
                    _mainwindow.MyProfile_Copy.Visibility = Visibility.Visible;
                    _mainwindow.LogoPanel.Visibility = Visibility.Visible;
                    _mainwindow.PropertiesSplitter_Copy.Visibility = Visibility.Visible;
                    _mainwindow.TasksPanel.Visibility = Visibility.Visible;
                    if (_mainwindow.TaskListControl.DataContext != null)
                    {
                        taskStatusList = _mainwindow.TaskListControl.DataContext as List<TaskStatusMonitor>;

                    }
                    else
                    {
                        taskStatusList = new List<TaskStatusMonitor>();
                    }
                    var runningTask = taskStatusList.Where(m => m.TaskName == taskName).Select(m => m).LastOrDefault();
                    if (runningTask != null)
                    {
                        runningTask.TickIcon = "../Images/TickIcon.png";
                        runningTask.FG = "#2b579a";
                        if (runningTask.Completed != "Visible")
                        {
                            runningTask.Status = "Visible";
                        }

                        runningTask.ProgressValue = progress.ToString();
                        _mainwindow.TaskListControl.Items.Refresh();
                        _mainwindow.TaskListControl.DataContext = taskStatusList;
                        _mainwindow._snaphotRunner.ProgressBar.Visibility = Visibility.Visible;
                        _mainwindow._snaphotRunner.NameText.Text = taskName;
                        _mainwindow._snaphotRunner.DescriptionText.Text = runningTask.TaskDescription;
                        _mainwindow._snaphotRunner.StatusText.Text = runningTask.StatusText;
                        _mainwindow._snaphotRunner.ProgressBar.Value = Convert.ToDouble(runningTask.ProgressValue);



                        if (SnapShotAdd)
                        {
                            SnapShotAdd = false;

                            _mainwindow._snaphotRunner.TaskEndButton.Click += new RoutedEventHandler(endTaskButton_Click);
                        }
                    }
                }
                catch (Exception e)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(Progess), e);
                }
            }));
        }

        /// <summary>
        /// Runtime message for a snapshot. Only the runner's RunTime label and the mirrored fields
        /// change; the task row itself is not modified, and a task with no row gets no update.
        /// </summary>
        public async Task SnapShotTaskRuntime(string taskName, string time)
        {
            await Application.Current.Dispatcher.BeginInvoke(
            new Action(() =>
            {
                try
                {
                    List<TaskStatusMonitor> taskStatusList = null;
                    MainWindow _mainwindow = (MainWindow)Application.Current.MainWindow;
                    _mainwindow.MyProfile_Copy.Visibility = Visibility.Visible;
                    _mainwindow.LogoPanel.Visibility = Visibility.Visible;
                    _mainwindow.PropertiesSplitter_Copy.Visibility = Visibility.Visible;
                    _mainwindow.TasksPanel.Visibility = Visibility.Visible;
                    if (_mainwindow.TaskListControl.DataContext != null)
                    {
                        taskStatusList = _mainwindow.TaskListControl.DataContext as List<TaskStatusMonitor>;
                    }
                    else
                    {
                        taskStatusList = new List<TaskStatusMonitor>();
                    }
                    var runningTask = taskStatusList.Where(m => m.TaskName == taskName).Select(m => m).LastOrDefault();
                    if (runningTask != null)
                    {
                        _mainwindow._snaphotRunner.RunTime.Content = time;
                        _mainwindow._snaphotRunner.ProgressBar.Visibility = Visibility.Visible;
                        _mainwindow._snaphotRunner.NameText.Text = taskName;
                        _mainwindow._snaphotRunner.DescriptionText.Text = runningTask.TaskDescription;
                        _mainwindow._snaphotRunner.StatusText.Text = runningTask.StatusText;
                        _mainwindow._snaphotRunner.ProgressBar.Value = Convert.ToDouble(runningTask.ProgressValue);
                        if (SnapShotAdd)
                        {
                            SnapShotAdd = false;

                            _mainwindow._snaphotRunner.TaskEndButton.Click += new RoutedEventHandler(endTaskButton_Click);
                        }
                    }
                }
                catch (Exception e)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(Status), e);
                }

            }));
        }

        /// <summary>
        /// Sends a compare runtime to every open tab tagged LiveCompare or LiveCompareTaskRunner;
        /// CompareCheckTaskRunTime decides for each tab whether the task name matches. A Tag that
        /// is not an ActionType makes the cast throw, which ends the loop in the catch.
        /// </summary>
        public async Task CompareTaskRuntime(string taskName, string taskType, string time)
        {
            await Application.Current.Dispatcher.BeginInvoke(
            new Action(() =>
            {
                try
                {
                    MainWindow LiveCompare = null;
                    LiveCompare = (MainWindow)Application.Current.MainWindow;
                    TabItem TempTabItem = new TabItem();

                    foreach (TabItem item in LiveCompare.TabList.Items)
                    {
                        if (item.Tag != null)
                        {
                            if ((ActionType)item.Tag == ActionType.LiveCompare || (ActionType)item.Tag == ActionType.LiveCompareTaskRunner)
                            {
                                TempTabItem = item;

                                CompareCheckTaskRunTime(TempTabItem, taskName, taskType, time);


                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(CompareTaskRuntime), e);
                }

            }));
        }

        /// <summary>
        /// Runtime counterpart of ComapreCheckTaskRunner. It finds or creates the runner control
        /// the same way and runs the same one-time setup gated by CanAdd. It writes time into
        /// RunTimeLabel when the tab's task name equals TaskName.
        /// </summary>
        public void CompareCheckTaskRunTime(TabItem tempItem, string TaskName, string TaskType, string time)
        {
            UserControls.CompareTaskRunner tempcomparetaskrunner = null;
            LiveCompare temp = null;
            if (tempItem != null && tempItem.Content != null)
            {
                if (tempItem.Content is LiveCompare)
                {
                    temp = tempItem.Content as LiveCompare;
                    if (temp.RunnerPanel.Children.Count > 0)
                    {
                        if (temp.RunnerPanel.Children[0] is UserControls.CompareTaskRunner)
                        {
                            tempcomparetaskrunner = temp.RunnerPanel.Children[0] as UserControls.CompareTaskRunner;
                        }
                        else
                        {
                            tempcomparetaskrunner = new UserControls.CompareTaskRunner();
                        }
                    }
                    else
                    {
                        tempcomparetaskrunner = new UserControls.CompareTaskRunner();
                    }
                }
                else if (tempItem.Content is UserControls.CompareTaskRunner)
                {
                    tempcomparetaskrunner = tempItem.Content as UserControls.CompareTaskRunner;
                }

                if (tempItem.Content is LiveCompare)
                {
                    if (CanAdd)
                    {
                        CanAdd = false;
                        temp.SettingsPanel.Visibility = Visibility.Collapsed;
                        temp.RunnerPanel.Visibility = Visibility.Visible;
                        temp.RunnerPanel.Children.Clear();
                        temp.RunnerPanel.Children.Insert(0, tempcomparetaskrunner);
                        LiveCompareSettings model = GetLiveCompareSettings(TaskName, TaskType);
                        tempcomparetaskrunner.TaskNameText.Text = model.TaskName;
                        tempcomparetaskrunner.DescriptionText.Text = model.Description;
                        if (model.SiteDetails[0].SourceSite.Scope == 3)
                        {
                            ObjectType = model.SiteDetails[0].SourceSite.ListType.ToString();
                        }
                        taskName = model.TaskName;
                        taskType = model.TaskType;
                        tempcomparetaskrunner.TaskEndButton.Tag = taskName + "," + taskType;
                        tempcomparetaskrunner.TaskEndButton.Click += new RoutedEventHandler(endTaskButton_Click);
                    }
                }
                else
                {
                    if (CanAdd)
                    {
                        CanAdd = false;
                        LiveCompareSettings model = GetLiveCompareSettings(TaskName, TaskType);
                        tempcomparetaskrunner.TaskNameText.Text = model.TaskName;
                        tempcomparetaskrunner.DescriptionText.Text = model.Description;
                        if (model.SiteDetails[0].SourceSite.Scope == 3)
                        {
                            ObjectType = model.SiteDetails[0].SourceSite.ListType.ToString();
                        }

                        taskName = model.TaskName;
                        taskType = model.TaskType;
                        tempcomparetaskrunner.TaskEndButton.Tag = taskName + "," + taskType;
                        tempcomparetaskrunner.TaskEndButton.Click += new RoutedEventHandler(endTaskButton_Click);
                    }
                }
                if (temp != null)
                {
                    if (temp.TaskName == TaskName)
                    {
                        tempcomparetaskrunner.RunTimeLabel.Content = time;
                    }
                }
                else
                {
                    if (tempcomparetaskrunner.TaskName == TaskName)
                    {
                        tempcomparetaskrunner.RunTimeLabel.Content = time;
                    }
                }
            }
        }



        /// <summary>
        /// Completes a live compare. The job rows are marked Completed in the database, then the
        /// compare tab is closed, ShowData opens the result tab, and the snapshot and task lists
        /// are reloaded. CanAdd is re-armed first, so the next run is wired again.
        /// </summary>
        public async Task CompareExit(string taskName, List<int> jobId, string taskType)
        {
            try
            {
                CanAdd = true;
                // Each job id gets its own context and its own save. A row is matched by name,
                // uniqueId and type. If none matches, _job is null and the assignment throws; the
                // catch logs it, and later job ids and the UI step are skipped.
                foreach (int job in jobId)
                {
                    DBConnectionString connectionString = new DBConnectionString();
                    SharePointContext data = new SharePointContext(connectionString.GetConnectionString());
                    Job _job = data.Jobs.Where(m => m.JobName == taskName && m.uniqueId == job && m.JobType == taskType).FirstOrDefault();
                    _job.JobStatus = "Completed";

                    await data.SaveChangesAsync();
                }

                // The UI step is an async lambda passed as an Action, so this await returns once
                // the lambda first yields at ShowData. The reloads after ShowData then run later
                // on the UI thread.
                await Application.Current.Dispatcher.BeginInvoke(
                new Action(async () =>
                {
                    MainWindow tempTabControl = (MainWindow)Application.Current.MainWindow;
                    TabItem TaskTabPage = null;

                    // The loop keeps the last tab tagged LiveCompare or LiveCompareTaskRunner, so
                    // only that tab is closed. It is closed through the IActions interface of the
                    // main window, with false as the second argument.
                    foreach (TabItem item in tempTabControl.TabList.Items)
                    {
                        if (item.Tag != null)
                        {
                            if ((ActionType)item.Tag == ActionType.LiveCompare || (ActionType)item.Tag == ActionType.LiveCompareTaskRunner)
                            {
                                TaskTabPage = item;
                            }
                        }
                    }
                    if (TaskTabPage != null)
                    {
                        IActions actions = tempTabControl;
                        actions.CloseTab(TaskTabPage, false);
                    }

                    await ShowData(taskName, taskType);
                    tempTabControl.LoadAllSnapshot();
                    tempTabControl.LoadTaskList();
                }));
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(CompareExit), exp);
            }
        }

        /// <summary>
        /// Opens the result tab for a finished task. A T101 type builds a snapshot view: an
        /// InventoryViewForm over one row per JobId part, all with the settings' source site. Any
        /// other type builds a compare view: a tree of the first site's lists or site items, inside
        /// a TreeListView with one row per job, paired with SiteDetails by position. Either way, an
        /// existing tab with the same Name is removed, and the new tab is appended and selected.
        /// </summary>
        public async Task ShowData(string taskName, string taskType)
        {
            if (taskType == TaskType.T101.ToString())
            {
                await Application.Current.Dispatcher.BeginInvoke(
                 new Action(() =>
                 {
                     try
                     {
                         List<InventorySettings> inventoryModel = new List<InventorySettings>();
                         MainWindow tempTabControl = (MainWindow)Application.Current.MainWindow;
                         DockPanel headerPanel = null;
                         TextBlock tb = null;
                         CloseButton cb = null;
                         TaskSettings model = GetSnapShotSettings(taskName, taskType);
                         XPathDocument document = GetHistoryFile(taskName, taskType);
                         XPathNavigator navigator = document.CreateNavigator();
                         // JobId parts go straight to Convert.ToInt32, so "12,15" gives rows 12
                         // and 15, and a part that is not a number throws. The catch in this
                         // branch is empty, so no tab is added and nothing is logged.
                         List<string> SnapShotJobList = navigator.SelectSingleNode(@"//TaskHistory/@JobId").Value.Split(',').ToList();
                         int index = 0;
                         foreach (string job in SnapShotJobList)
                         {
                             InventorySettings tempmodel = new InventorySettings();
                             tempmodel.UniqueId = Convert.ToInt32(job);
                             tempmodel.TaskStarted = Convert.ToDateTime(navigator.SelectSingleNode(@"//TaskHistory/@StartTime").Value);
                             tempmodel.TaskName = model.TaskName;
                             tempmodel.Scope = model.SourceSite.Scope;
                             tempmodel.JobType = model.TaskType;
                             tempmodel.NodeText = model.SourceSite.URL;
                             // Every row carries the same source scope, URL and customization
                             // settings text, since the snapshot settings describe a single source
                             // site.
                             tempmodel.Settings = model.InventoryCustomization.Settings.ToString();
                             inventoryModel.Add(tempmodel);
                             index++;
                         }


                         InventoryViewForm snapshotForm = new InventoryViewForm(inventoryModel, model);
                         headerPanel = new DockPanel();
                         headerPanel.HorizontalAlignment = HorizontalAlignment.Center;
                         headerPanel.VerticalAlignment = VerticalAlignment.Center;
                         tb = new TextBlock();
                         tb.VerticalAlignment = VerticalAlignment.Bottom;
                         cb = new CloseButton(tempTabControl);
                         tb.Text = string.Concat("View Snapshot (", taskName, ") ");
                         tb.Tag = ActionType.ViewSnapShot;
                         headerPanel.Children.Add(tb);
                         headerPanel.Children.Add(cb);
                         TabItem newItem = new TabItem();
                         newItem.Content = snapshotForm;
                         newItem.Header = headerPanel;
                         newItem.Visibility = Visibility.Visible;
                         newItem.IsSelected = true;
                         newItem.Name = "SingleSnapShot";
                         bool hasTab = false;
                         TabItem TempTabItem1 = null;
                         // Tabs are matched by the Name "SingleSnapShot". The last match is
                         // removed and the new tab appended, so one earlier snapshot tab is
                         // replaced per call.
                         foreach (TabItem item in tempTabControl.TabList.Items)
                         {
                             if (item.Name == newItem.Name)
                             {
                                 hasTab = true;
                                 TempTabItem1 = item;
                             }
                         }
                         if (hasTab)
                         {
                             tempTabControl.TabList.Items.Remove(TempTabItem1);
                             tempTabControl.TabList.Items.Add(newItem);

                         }
                         else
                         {
                             tempTabControl.TabList.Items.Add(newItem);
                         }
                     }
                     catch (Exception)
                     {
                     }
                 }));
            }
            else
            {
                await Application.Current.Dispatcher.BeginInvoke(
                 new Action(() =>
                 {
                     try
                     {
                         MainWindow tempTabControl = (MainWindow)Application.Current.MainWindow;
                         DockPanel headerPanel = null;
                         TextBlock tb = null;
                         CloseButton dd = null;
                         List<TreeViewItemData> treeNodes = null;
                         List<TreeViewItemData> TempTreeViewItem = null;
                         List<InventorySettings> inventoryModel = new List<InventorySettings>();
                         // The layout switches to the result host first; the other side panels are
                         // collapsed further down, once the rows are built.
                         tempTabControl.StartPanel.Visibility = Visibility.Collapsed;
                         tempTabControl.ResultHost.Visibility = Visibility.Visible;
                         tempTabControl.PropertiesPanel.Visibility = Visibility.Collapsed;
                         string content = "";
                         LiveCompareSettings model = GetLiveCompareSettings(taskName, taskType);
                         XPathDocument document = GetHistoryFile(taskName, taskType);
                         XPathNavigator navigator = document.CreateNavigator();
                         List<string> CompareJobList = navigator.SelectSingleNode(@"//TaskHistory/@JobId").Value.Split(',').ToList();
                         int index = 0;
                         foreach (string job in CompareJobList)
                         {
                             InventorySettings tempmodel = new InventorySettings();
                             tempmodel.UniqueId = Convert.ToInt32(job);
                             tempmodel.TaskStarted = Convert.ToDateTime(navigator.SelectSingleNode(@"//TaskHistory/@StartTime").Value);
                             tempmodel.TaskName = model.TaskName;
                             tempmodel.Scope = model.SiteDetails[index].SourceSite.Scope;
                             tempmodel.JobType = model.TaskType;
                             tempmodel.NodeText = model.SiteDetails[index].SourceSite.URL;
                             inventoryModel.Add(tempmodel);
                             index++;
                         }
                         if (model.SiteDetails[0].SourceSite.Scope == 3)
                         {
                             content = model.SiteDetails[0].SourceSite.ListType.ToString();
                         }
                         tempTabControl.NewSnapshotPanel.Visibility = Visibility.Collapsed;
                         tempTabControl.NewComparePanel.Visibility = Visibility.Collapsed;
                         tempTabControl.SnapshotListPanel.Visibility = Visibility.Collapsed;
                         tempTabControl.CompareListPanel.Visibility = Visibility.Collapsed;
                         tempTabControl.ScheduleListPanel.Visibility = Visibility.Collapsed;
                         tempTabControl.PropertiesPanel.Visibility = Visibility.Collapsed;
                         tempTabControl.SettingsPanel.Visibility = Visibility.Collapsed;
                         tempTabControl.HistoryPanel.Visibility = Visibility.Collapsed;
                         tempTabControl.HelpPanel.Visibility = Visibility.Collapsed;
                         // The new grid and tree are stored in the main window's treeGridView and
                         // treeView fields, replacing any from an earlier result.
                         tempTabControl.treeGridView = new TreeListView(inventoryModel, tempTabControl);
                         tempTabControl.treeView = new TreeViewUserControl(tempTabControl.treeGridView);
                         if (content == "Library" || content == "List")
                         {
                             TreeViewItemData tempRootV1Node = new TreeViewItemData();
                             tempRootV1Node.Title = "List and Library";
                             tempRootV1Node.Image = @"../Images/" + "itgen.png";
                             tempRootV1Node.TreeViewItemType = SPTreeNodeType.SharePointList;
                             tempRootV1Node.Expand = true;
                             tempRootV1Node.Children = new System.Collections.ObjectModel.ObservableCollection<TreeViewItemData>();
                             tempTabControl.AddListTreeViewItems(ref tempRootV1Node, model.SiteDetails[0]);
                             treeNodes = new List<TreeViewItemData>();
                             treeNodes.Add(tempRootV1Node);
                         }
                         else
                         {
                             TreeViewItemData siteNode = new TreeViewItemData();
                             siteNode.Image = @"/Images/SharePointFoundation16.png";
                             siteNode.Title = "Site";
                             siteNode.TreeViewItemType = SPTreeNodeType.Site;
                             siteNode.Expand = true;
                             TempTreeViewItem = new List<TreeViewItemData>();
                             tempTabControl.AddSiteTreeViewItems(ref TempTreeViewItem, model.SiteDetails[0]);
                             siteNode.Children = new System.Collections.ObjectModel.ObservableCollection<TreeViewItemData>(TempTreeViewItem);
                             treeNodes = new List<TreeViewItemData>();
                             treeNodes.Add(siteNode);
                         }
                         // The tree becomes the first child of the grid's control part, and the
                         // grid itself becomes the tab's content.
                         tempTabControl.treeView.treeViewItems.ItemsSource = treeNodes;
                         tempTabControl.treeGridView.treeGridViewControlPart.Children.Insert(0, tempTabControl.treeView);
                         headerPanel = new DockPanel();
                         headerPanel.HorizontalAlignment = HorizontalAlignment.Center;
                         headerPanel.VerticalAlignment = VerticalAlignment.Center;
                         tb = new TextBlock();
                         tb.VerticalAlignment = VerticalAlignment.Bottom;
                         dd = new CloseButton(tempTabControl);
                         tb.Text = tb.Text = "View Result (" + taskName + ") ";
                         tb.Tag = ActionType.ViewCompare;
                         headerPanel.Children.Add(tb);
                         headerPanel.Children.Add(dd);
                         TabItem newItem = new TabItem();
                         newItem.Content = tempTabControl.treeGridView;
                         newItem.Header = headerPanel;
                         newItem.Visibility = Visibility.Visible;
                         newItem.IsSelected = true;
                         // Compare results share the Name "Compare", so a new result replaces the
                         // earlier compare result tab with the same remove-then-add step as the
                         // snapshot branch.
                         newItem.Name = "Compare";
                         bool hasTab = false;
                         TabItem TempTabItem1 = null;
                         foreach (TabItem item in tempTabControl.TabList.Items)
                         {
                             if (item.Name == newItem.Name)
                             {
                                 hasTab = true;
                                 TempTabItem1 = item;
                             }
                         }
                         if (hasTab)
                         {
                             tempTabControl.TabList.Items.Remove(TempTabItem1);
                             tempTabControl.TabList.Items.Add(newItem);

                         }
                         else
                         {
                             tempTabControl.TabList.Items.Add(newItem);
                         }
                     }
                     catch (Exception exp)
                     {
                         ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(CompareExit), exp);
                     }
                 }));
                // Re-armed only after the compare branch's dispatch has been awaited, so the next
                // compare run is wired again.
                CanAdd = true;
            }
        }

        /// <summary>
        /// Ends a snapshot run. The task row is shown as completed, and the newest job row with the
        /// task's name is set to Completed in the database. The snapshot and task lists are
        /// reloaded, the first SnapshotTaskRunner tab is closed, and ShowData opens the result.
        /// With no matching row, the marking and database step is skipped, but the reloads and
        /// ShowData still run. The lambda runs as async void, so the outer await can return before
        /// the save and ShowData finish.
        /// </summary>
        public async Task Exit(string taskName, string taskType)
        {
            await Application.Current.Dispatcher.BeginInvoke(
            new Action(async () =>
            {
                try
                {
                    List<TaskStatusMonitor> taskStatusList = null;
                    MainWindow _mainwindow = (MainWindow)Application.Current.MainWindow;
                    _mainwindow.MyProfile_Copy.Visibility = Visibility.Visible;
                    _mainwindow.LogoPanel.Visibility = Visibility.Visible;
                    _mainwindow.PropertiesSplitter_Copy.Visibility = Visibility.Visible;
                    _mainwindow.TasksPanel.Visibility = Visibility.Visible;
                    if (_mainwindow.TaskListControl.DataContext != null)
                    {
                        taskStatusList = _mainwindow.TaskListControl.DataContext as List<TaskStatusMonitor>;
                    }
                    else
                    {
                        taskStatusList = new List<TaskStatusMonitor>();
                    }
                    var runningTask = taskStatusList.Where(m => m.TaskName == taskName).Select(m => m).LastOrDefault();
                    if (runningTask != null)
                    {
                        runningTask.TickIcon = "../Images/TickIcon.png";
                        runningTask.FG = "#2b579a";
                        // Status collapsed with Completed visible is the state that Status and
                        // Progess check, so later progress messages leave this row marked
                        // completed.
                        runningTask.Status = "Collapsed";
                        runningTask.Completed = "Visible";
                        _mainwindow.TaskListControl.Items.Refresh();
                        _mainwindow.TaskListControl.DataContext = taskStatusList;
                        _mainwindow._snaphotRunner.ProgressBar.Visibility = Visibility.Visible;
                        _mainwindow._snaphotRunner.NameText.Text = taskName;
                        _mainwindow._snaphotRunner.DescriptionText.Text = runningTask.TaskDescription;
                        _mainwindow._snaphotRunner.StatusText.Text = runningTask.StatusText;
                        _mainwindow._snaphotRunner.ProgressBar.Value = Convert.ToDouble(runningTask.ProgressValue);

                        DBConnectionString connectionString = new DBConnectionString();
                        SharePointContext data = new SharePointContext(connectionString.GetConnectionString());
                        // The job is matched by name, and with several jobs of one name the
                        // newest row is updated.
                        Job _job = data.Jobs.Where(m => m.JobName == runningTask.TaskName).OrderByDescending(m => m.uniqueId).FirstOrDefault();
                        // If no job row has this name, _job is null and the assignment throws. The
                        // catch logs it, and the reloads, tab removal and ShowData are skipped.
                        _job.JobStatus = "Completed";
                        await data.SaveChangesAsync();
                    }
                    _mainwindow.LoadAllSnapshot();
                    _mainwindow.LoadTaskList();
                    // The loop stops at the first matching tab once it is removed; enumerating the
                    // Items collection further after a removal would throw.
                    foreach (TabItem item in _mainwindow.TabList.Items)
                    {
                        if (item.Tag != null && (ActionType)item.Tag == ActionType.SnapshotTaskRunner)
                        {
                            _mainwindow.TabList.Items.Remove(item);
                            break;
                        }
                    }

                    await ShowData(taskName, taskType);
                }
                catch (Exception exp)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(Exit), exp);
                }
            }));
        }

        /// <summary>
        /// Logs the new connection id, then sends "Connected" to that client. SendConnectionId is
        /// started on the thread pool and not awaited, so the connect completes without waiting for
        /// the message.
        /// </summary>
        public override Task OnConnected()
        {
            ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(OnConnected), "Connected", this.Context.ConnectionId);
            SendConnectionId();
            return base.OnConnected();
        }

        /// <summary>
        /// Clients.Caller is dynamic; the OnResponseReceived call goes to the connection that made
        /// the current hub call.
        /// </summary>
        private Task SendConnectionId()
        {
            return Task.Run(() => Clients.Caller.OnResponseReceived("Connected"));
        }

        public override Task OnReconnected()
        {
            return base.OnReconnected();
        }

        /// <summary>
        /// Logs the id of the closing connection; value is passed to the base unchanged.
        /// </summary>
        public override Task OnDisconnected(bool value)
        {
            ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(OnDisconnected), "Disconnected", this.Context.ConnectionId);
            return base.OnDisconnected(value);
        }

        /// <summary>
        /// Report progress message. It first updates the first notification pane entry whose
        /// ReportName matches: it copies the status and value and sets IsMarquee false, the reverse
        /// of what RefreshTaskNotification sets for new entries. Then, if the report frame shows a
        /// ViewReport, it updates that view. The first message that finds CanAdd true tags the
        /// Cancel button with the view and gives it SnapshotBtnCancel_Click, whichever report the
        /// view shows. A view for another report only hides its cancel grid.
        /// </summary>
        public async Task ProgressStatus(ProgressViewModel progressViewModel)
        {
            await Application.Current.Dispatcher.BeginInvoke(
             new Action(() =>
             {
                 try
                 {


                     Home _home = Application.Current.MainWindow as Home;

                     if (_home.NotifyPane.Count > 0)
                     {
                         NotificationStatusPane notify = _home.NotifyPane.Where(m => m.ReportName == progressViewModel.ReportName).FirstOrDefault();
                         if (notify != null)
                         {
                             notify.ReportStatus = progressViewModel.SiteStatus;
                             notify.IsMarquee = false;
                             notify.ProgressValue = progressViewModel.ProgressValue;
                         }
                     }

                     if (_home.GlobalReportsTabControl != null && _home.GlobalReportsTabControl.ReportFrame.Content != null && _home.GlobalReportsTabControl.ReportFrame.Content is ViewReport)
                     {
                         ViewReport viewReport = _home.GlobalReportsTabControl.ReportFrame.Content as ViewReport;
                         if (CanAdd)
                         {
                             CanAdd = false;
                             viewReport.reportResult.CancelButton.Tag = viewReport;
                             viewReport.reportResult.CancelButton.Click += new RoutedEventHandler(SnapshotBtnCancel_Click);
                         }

                         // For the matching report, the start and status panels, filter, reload
                         // and pause buttons and the header buttons are hidden, and the cancel
                         // grid is shown. The job id is stored on the view and in reportJobId.
                         // Site, status, counts and percentage are written; 37 becomes "37%".
                         if (viewReport.reportResult.ReportName == progressViewModel.ReportName)
                         {
                             viewReport.reportResult.ReportStartTest.Visibility = Visibility.Collapsed;
                             viewReport.reportResult.ReportStatusPanel.Visibility = Visibility.Collapsed;
                             // The Stop handler is replaced on every progress message for the
                             // matching report, so only the latest one stays attached.
                             if (reportStopHandler != null)
                             {
                                 viewReport.reportResult.StopButton.Click -= reportStopHandler;
                             }
                             reportStopHandler = new RoutedEventHandler(btCancel_Click);
                             viewReport.reportResult.StopButton.Click += reportStopHandler;
                             viewReport.reportResult.FilterNavigatorButton.Visibility = Visibility.Collapsed;
                             viewReport.reportResult.ReloadButton.Visibility = Visibility.Collapsed;
                             viewReport.reportResult.PauseButton.Visibility = Visibility.Collapsed;
                             viewReport.reportResult.HeaderButtonPanel.Visibility = Visibility.Collapsed;
                             viewReport.reportResult.CancelReportGrid.Visibility = Visibility.Visible;
                             viewReport.reportResult.CanCancel.Visibility = Visibility.Collapsed;
                             viewReport.reportResult.jobId = progressViewModel.JobId;
                             reportJobId = progressViewModel.JobId;
                             viewReport.reportResult.ReportNameText.Text = progressViewModel.ReportName;
                             viewReport.reportResult.AuditClassStatusText.Text = progressViewModel.SiteText;
                             viewReport.reportResult.AuditScopeStatusText.Text = progressViewModel.SiteStatus;
                             viewReport.reportResult.ItemsToProcessText.Text = progressViewModel.ItemsToProcess;
                             viewReport.reportResult.ItemsProcessedText.Text = progressViewModel.ItemsProcessed;
                             viewReport.reportResult.ItemsRemainingText.Text = progressViewModel.ItemsRemaining;
                             viewReport.reportResult.ProgressBars.Value = progressViewModel.ProgressValue;
                             viewReport.reportResult.PercentageText.Text = progressViewModel.ProgressValue + "%";
                             // Until ProgressStatusRunTime writes a time, an empty label shows
                             // "Calculating..."; a label that already has a time keeps it.
                             if (viewReport.reportResult.RunTimeLabel.Text == "")
                             {
                                 viewReport.reportResult.RunTimeLabel.Text = "Calculating...";
                             }
                         }
                         else
                         {
                             viewReport.reportResult.CancelReportGrid.Visibility = Visibility.Collapsed;
                         }
                     }
                 }
                 catch (Exception e)
                 {
                     ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(ProgressStatus), e);
                 }
             }));


        }

        /// <summary>
        /// Report-finished message. On a pool thread it rebuilds the running-task notifications
        /// once if flagged, loads the task's settings and refreshes the admin schedule list on the
        /// UI thread; that whole step is awaited before the report view is touched. Then, if the
        /// frame shows a ViewReport for ReportName, a T101 task reloads its snapshot and restores
        /// the buttons. A T106 to T111 task with a nonzero JobId reloads its last-run results and
        /// date range. The outer lambda runs as async void.
        /// </summary>
        public async Task ProgressStatusExit(string ReportName, string TaskName, string TaskType, int JobId, string availableDate)
        {
            await Application.Current.Dispatcher.BeginInvoke(
             new Action(async () =>
             {
                 try
                 {
                     Home _home = Application.Current.MainWindow as Home;

                     try
                     {
                         ScheduleDetails ScheduleInfo = new ScheduleDetails();
                         // TaskSettings.CreateInstance runs off the UI thread here, while the
                         // schedule list refresh is sent back through the dispatcher and awaited.
                         await Task.Run(async () =>
                         {
                             try
                             {
                                 TaskSettings settings = null;
                                 if (isTaskRefreshNeeded)
                                 {
                                     isTaskRefreshNeeded = false;
                                     // RefreshTaskNotification touches Home's collections, so it
                                     // is run on the UI thread through the dispatcher.
                                     await Application.Current.Dispatcher.BeginInvoke(new Action(RefreshTaskNotification));
                                 }
                                 settings = TaskSettings.CreateInstance(TaskName, TaskType);
                                 if (settings != null)
                                 {
                                     ScheduleInfo = settings.ScheduleInfo;
                                 }
                                 await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                 {
                                     if (_home.AdminControl != null && _home.AdminControl.ScheduleList != null)
                                     {
                                         _home.AdminControl.ScheduleList.RefreshScheduleListOnExcute();
                                     }
                                 }));
                             }
                             catch (Exception exp)
                             {
                                 ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "schedule", exp.Message);
                             }
                         });
                     }
                     catch (Exception exp)
                     {
                         ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(ProgressStatusExit), exp);
                     }

                     if (_home.GlobalReportsTabControl != null && _home.GlobalReportsTabControl.ReportFrame.Content != null && _home.GlobalReportsTabControl.ReportFrame.Content is ViewReport)
                     {
                         ViewReport viewModel = _home.GlobalReportsTabControl.ReportFrame.Content as ViewReport;
                         if (viewModel.reportResult.ReportName == ReportName)
                         {
                             // For T101, the snapshot is reloaded for JobId, and only after that
                             // are Reload, Pause and the cancel option restored. An exception from
                             // ViewSnapshot is caught silently, and the restore lines are skipped.
                             if (TaskType == "T101")
                             {
                                 SnapshotCanAdd = true;
                                 try
                                 {
                                     await viewModel.reportResult.ViewSnapshot(ReportName, TaskType, JobId);
                                     viewModel.reportResult.ReloadButton.Visibility = Visibility.Visible;
                                     viewModel.reportResult.PauseButton.Visibility = Visibility.Visible;
                                     viewModel.reportResult.CancelReportGrid.Visibility = Visibility.Collapsed;
                                     viewModel.reportResult.CanCancel.Visibility = Visibility.Visible;
                                 }
                                 catch (Exception)
                                 {

                                 }
                             }
                             else
                             {

                                 // The audit history types T106 to T111 with a nonzero JobId
                                 // re-arm both refresh flags, load the last run's results and show
                                 // the date range. A JobId of 0 leaves the view unchanged.
                                 if (TaskType == "T106" || TaskType == "T107" || TaskType == "T108" || TaskType == "T109" || TaskType == "T110" || TaskType == "T111")
                                 {
                                     if (JobId != 0)
                                     {
                                         isTaskRefreshNeeded = true;
                                         isTaskNotificationNeedsRefresh = true;
                                         viewModel.reportResult.jobId = JobId;
                                         viewModel.reportResult.ReportLastRunResults(ReportName, TaskName, true);
                                         if (availableDate != "")
                                         {
                                             // An availableDate of "X" gives "X - " followed by
                                             // the current local time in the current culture's
                                             // format; an empty string leaves the old range text.
                                             viewModel.reportResult.ReportDateRangeText.Text = availableDate.ToString() + " - " + DateTime.Now;
                                         }
                                         if (HaveDataAvailableSinceShown(ReportName))
                                         {
                                             viewModel.reportResult.ReportDateRangeText.Visibility = Visibility.Visible;
                                             viewModel.reportResult.DateLabel.Visibility = Visibility.Visible;
                                         }
                                         else
                                         {
                                             viewModel.reportResult.ReportDateRangeText.Visibility = Visibility.Collapsed;
                                             viewModel.reportResult.DateLabel.Visibility = Visibility.Collapsed;
                                         }

                                     }
                                 }

                             }
                         }
                     }
                 }
                 catch (Exception exp)
                 {
                     ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(ProgressStatusExit), exp);
                 }
             }));


        }

        /// <summary>
        /// True when ReportName is one of the fixed names (an exact, case-sensitive match) or
        /// contains "Audit" with that exact case. "Stale Sites" and "Site Audit Log" give true;
        /// "site audit log" gives false. A null name fails the array test, then ReportName.Contains
        /// throws; the catch logs it and false is returned.
        /// </summary>
        Boolean HaveDataAvailableSinceShown(string ReportName)
        {
            try
            {
                string[] myStringArray = new string[] { "Last Deleted Items", "Last Modified Items", "Newly Added Items", "Checked Out Documents (Library Only)", "Site Activity", "List Activity", "Inactive Users", "List Hits", "List Hits - Monthly Usage", "List Visits", "Page Hits", "Page Hits - Monthly Usage", "Page Visits", "Site Hits Summary", "Site Hits Summary - Monthly Usage", "Site Usage Summary", "Site Visitors", "Site Visitors - Monthly Usage", "Stale Documents", "Stale Lists", "Stale Sites" };
                if (myStringArray.Contains(ReportName) || ReportName.Contains("Audit"))
                {
                    return true;
                }
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(HaveDataAvailableSinceShown), exp);
            }
            return false;
        }

        /// <summary>
        /// Sends one compare status message to every open tab tagged LiveCompare or
        /// LiveCompareTaskRunner. ComapreCheckTaskRunner filters by task name, and CanAdd limits
        /// its setup to the first tab that reaches it.
        /// </summary>
        public async Task CompareStatus(string TaskName, string TaskType, Core.Models.CompareTaskRunner compareTaskRunner)
        {
            await Application.Current.Dispatcher.BeginInvoke(
            new Action(() =>
            {
                try
                {

                    MainWindow LiveCompare = null;
                    LiveCompare = (MainWindow)Application.Current.MainWindow;
                    TabItem TempTabItem = null;

                    foreach (TabItem item in LiveCompare.TabList.Items)
                    {
                        if (item.Tag != null)
                        {
                            if ((ActionType)item.Tag == ActionType.LiveCompare || (ActionType)item.Tag == ActionType.LiveCompareTaskRunner)
                            {
                                TempTabItem = item;
                                ComapreCheckTaskRunner(TempTabItem, TaskName, TaskType, compareTaskRunner);
                            }
                        }
                    }
                }
                catch (Exception exp)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), "Test", exp);
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(CompareStatus), exp);
                }
            }));
        }

        /// <summary>
        /// True when every character is a digit; an empty string is also true, because All over no
        /// elements is true. char.IsDigit accepts any Unicode decimal digit, not only 0 to 9.
        /// </summary>
        private static bool CheckJobIdValid(string s)
        {
            return s.All(char.IsDigit);
        }
        /// <summary>
        /// int.Parse with the current culture: "42" gives 42. An empty string, non-ASCII digits, or
        /// a value above int.MaxValue such as "3000000000" throws, so a string that CheckJobIdValid
        /// accepts can still fail here.
        /// </summary>
        private static int CheckJobId(string s)
        {
            return int.Parse(s);
        }

        /// <summary>
        /// Refreshes the admin schedule list on the UI thread when the admin control and its list
        /// exist, and does nothing otherwise.
        /// </summary>
        public async Task ScheduleNotificationStatusUpdate()
        {
            await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                try
                {
                    Home _home = Application.Current.MainWindow as Home;
                    if (_home.AdminControl != null && _home.AdminControl.ScheduleList != null)
                    {
                        _home.AdminControl.ScheduleList.RefreshScheduleListOnExcute();
                    }
                }
                catch (Exception exp)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", nameof(ScheduleNotificationStatusUpdate), exp.Message);
                }
            }));
        }

        /// <summary>
        /// Maps a task type code to a report type by exact string match: T106 to T111 go to the
        /// audit history types, and T301 goes to EMail. Any other value, including null, empty, or
        /// a different case such as "t111", falls through to SnapShot.
        /// </summary>
        public Core.Models.ReportType GetReportType(string TaskType)
        {
            Core.Models.ReportType reportType;
            if (TaskType == "T111")
            {
                reportType = Core.Models.ReportType.FileAuditHistory;
            }
            else if (TaskType == "T110")
            {
                reportType = Core.Models.ReportType.FolderAuditHistory;
            }
            else if (TaskType == "T109")
            {
                reportType = Core.Models.ReportType.ItemAuditHistory;
            }
            else if (TaskType == "T108")
            {
                reportType = Core.Models.ReportType.ListAuditHistory;
            }
            else if (TaskType == "T107")
            {
                reportType = Core.Models.ReportType.SiteAuditHistory;
            }
            else if (TaskType == "T106")
            {
                reportType = Core.Models.ReportType.AccountAuditHistory;
            }
            else if (TaskType == "T301")
            {
                reportType = Core.Models.ReportType.EMail;
            }
            else
            {
                reportType = Core.Models.ReportType.SnapShot;
            }

            return reportType;
        }

        /// <summary>
        /// Writes the date range to whichever ViewReport the report frame shows, without checking
        /// which report it belongs to.
        /// </summary>
        public async Task ReportDateRangeStatus(string dateRange)
        {
            await Application.Current.Dispatcher.BeginInvoke(
             new Action(() =>
             {
                 try
                 {
                     Home _home = Application.Current.MainWindow as Home;

                     if (_home.GlobalReportsTabControl != null && _home.GlobalReportsTabControl.ReportFrame.Content != null && _home.GlobalReportsTabControl.ReportFrame.Content is ViewReport)
                     {
                         ViewReport viewModel = _home.GlobalReportsTabControl.ReportFrame.Content as ViewReport;
                         viewModel.reportResult.ReportDateRangeText.Text = dateRange;
                     }
                 }
                 catch (Exception exp)
                 {
                     ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(ReportDateRangeStatus), exp);
                 }
             }));


        }
        /// <summary>
        /// Sets isReportCancelled on the hub object that receives this call; btCancel_Click reads
        /// the flag on the hub object its delegate was created from.
        /// </summary>
        public void ReportReadyCancellation()
        {
            isReportCancelled = true;
        }


        /// <summary>
        /// Report progress message for the newer progress model. While isTaskRefreshNeeded is set,
        /// the notification entries are rebuilt once through RefreshTaskNotification. The matching
        /// entry gets the progress text and percentage, and a ViewReport showing the same report
        /// switches to its running layout. On the first message while
        /// isTaskNotificationNeedsRefresh is true, the job id goes into reportJobId and
        /// btCancel_Click is attached to the Stop button with the view as its Tag. A null
        /// NotifyPane skips only the notification part.
        /// </summary>
        public async Task ReportProgressStatus(ReportProgressViewModel model)
        {
            await Application.Current.Dispatcher.BeginInvoke(
            new Action(() =>
            {
                try
                {
                    Home _home = Application.Current.MainWindow as Home;
                    if (_home.NotifyPane != null)
                    {
                        if (isTaskRefreshNeeded)
                        {
                            isTaskRefreshNeeded = false;
                            RefreshTaskNotification();
                        }
                        if (_home.NotifyPane.Count > 0)
                        {
                            NotificationStatusPane notify = _home.NotifyPane.Where(m => m.ReportName == model.reportName).FirstOrDefault();
                            if (notify != null)
                            {
                                notify.ReportStatus = model.progress;
                                // If percentage has a fraction, the int cast truncates it, so 57.9
                                // shows as 57.
                                notify.ProgressValue = (int)model.percentage;
                                notify.percentageInString = model.percentageInString;
                            }
                        }
                    }
                    if (_home.GlobalReportsTabControl != null && _home.GlobalReportsTabControl.ReportFrame.Content != null && _home.GlobalReportsTabControl.ReportFrame.Content is ViewReport)
                    {
                        ViewReport ViewReport = _home.GlobalReportsTabControl.ReportFrame.Content as ViewReport;
                        if (ViewReport.reportResult != null && ViewReport.reportResult.ReportName == model.reportName)
                        {
                            ViewReport.reportResult.HeaderButtonPanel.Visibility = Visibility.Collapsed;
                            ViewReport.reportResult.ReportStatusPanel.Visibility = Visibility.Visible;
                            ViewReport.reportResult.ReportStartTest.Visibility = Visibility.Collapsed;
                            ViewReport.reportResult.PauseButton.Visibility = Visibility.Collapsed;
                            ViewReport.reportResult.ReloadButton.Visibility = Visibility.Collapsed;
                            ViewReport.reportResult.WriterResultText.Visibility = Visibility.Collapsed;
                            ViewReport.reportResult.StopButton.Visibility = Visibility.Visible;
                            if (isTaskNotificationNeedsRefresh)
                            {
                                isTaskNotificationNeedsRefresh = false;

                                reportJobId = model.jobId;
                                ViewReport.reportResult.StopButton.Tag = ViewReport;
                                ViewReport.reportResult.StopButton.Click += new RoutedEventHandler(btCancel_Click);
                            }
                            ViewReport.reportResult.ReportResultTextBlock.Text = model.progress;
                        }
                    }
                }
                catch (Exception exp)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(ProgressStatus), exp);
                }
            }));


        }

        /// <summary>
        /// Rebuilds the running-task notifications from the running-task list. The first notifier
        /// badge gets the task count and is shown when the count is positive. When there are tasks,
        /// the notification pane is cleared and refilled with one indeterminate entry per task.
        /// Tasks that have a schedule settings file also get a notification-center entry and raise
        /// the notification counter. It runs synchronously: ReportProgressStatus calls it on the UI
        /// thread, and ProgressStatusExit calls it through the dispatcher.
        /// </summary>
        public void RefreshTaskNotification()
        {
            try
            {
                Home _home = Application.Current.MainWindow as Home;
                // Path.Combine with one argument returns it unchanged, so the file name is added
                // with a backslash by concatenation. CreateInstance gets false when that file
                // exists and true when it does not.
                string runningTasksFile = Path.Combine(Core.TaskManagerBase.SettingsFolderPath) + "\\CurrentRunningTaskDetails.xml";
                RunningTasksDetails TasksDetailsList = null;
                if (File.Exists(runningTasksFile))
                {
                    TasksDetailsList = RunningTasksDetails.CreateInstance(false);
                }
                else
                {
                    TasksDetailsList = RunningTasksDetails.CreateInstance(true);
                }
                int count = TasksDetailsList.TasksDetailsList.Count;
                // The badge is shown for a positive count but not hidden for zero here; with no
                // tasks, the pane is not cleared either.
                if (_home.Notifier != null && _home.Notifier.Count > 0)
                {
                    _home.Notifier[0].TaskCount = count;
                    if (count > 0)
                    {
                        _home.Notifier[0].Visible = Visibility.Visible;
                    }
                }
                if (_home.NotifyPane != null && TasksDetailsList.TasksDetailsList.Count > 0)
                {
                    _home.NotifyPane.Clear();
                    foreach (var details in TasksDetailsList.TasksDetailsList)
                    {
                        // New entries start as a marquee with value 100 and "Report is getting
                        // ready...". ProgressStatus and ReportProgressStatus later find them by
                        // ReportName, which is set to the task's taskName.
                        NotificationStatusPane statusPane = new NotificationStatusPane();
                        statusPane.IsMarquee = true;
                        statusPane.ProgressValue = 100;
                        statusPane.ReportName = details.taskName;
                        statusPane.ReportType = (Core.Models.ReportType)details.reportType;
                        statusPane.ReportStatus = "Report is getting ready...";
                        statusPane.Category = details.category;
                        statusPane.ReportUrl = details.url;
                        statusPane.ReportUserName = details.userName;
                        statusPane.ReportAgentName = details.agentName;
                        statusPane.TaskName = details.originalTaskName;
                        _home.NotifyPane.Add(statusPane);
                        TaskSettings settings = TaskSettings.CreateInstance(details.originalTaskName, "");
                        if (File.Exists(settings.ScheduleTaskSettingsFile))
                        {
                            NotificationCenter notification = new NotificationCenter();
                            notification.ReportName = details.originalTaskName;
                            notification.ReportStatus = "Report Started";
                            notification.ReportType = (Core.Models.ReportType)details.reportType;
                            notification.CompletedOn = DateTime.Now.ToString();
                            notification.ReportUrl = details.url;
                            notification.ReportUserName = details.userName;
                            notification.ReportAgentName = details.agentName;
                            notification.ViewResultVisibility = Visibility.Hidden;
                            // A notification-center entry is added only if none already has the
                            // same name as details.taskName, the same report type and the same
                            // URL.
                            if (_home.NotificationCenter.Where(m => m.ReportName == details.taskName && (int)m.ReportType == details.reportType && m.ReportUrl == details.url).Count() == 0)
                            {
                                _home.NotificationCenter.Add(notification);
                            }
                            ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(RefreshTaskNotification), notification.ReportName, notification.ReportStatus);
                            // The counter goes up by one for each task with a schedule settings
                            // file, whether or not a new entry was added, so a count of 3 with two
                            // such tasks ends at 5. The count is written back only when SideMenu
                            // exists, and Menu[2] mirrors it when the menu is present.
                            int notifyCount = _home.NotifyCenterCount[0].TaskCount + 1;
                            if (_home.SideMenu != null)
                            {
                                if (_home.SideMenu.Menu != null)
                                {
                                    _home.SideMenu.Menu[2].TaskCount = notifyCount;
                                }
                                _home.NotifyCenterCount[0].TaskCount = notifyCount;
                                if (_home.NotifyCenterCount[0].TaskCount > 0)
                                {
                                    _home.NotifyCenterCount[0].Visible = Visibility.Visible;
                                }
                                else
                                {
                                    _home.NotifyCenterCount[0].Visible = Visibility.Collapsed;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(RefreshTaskNotification), exp);
            }
        }

        /// <summary>
        /// Stop handler for a running report. On the first click while isReportCancelled is true,
        /// it re-arms the notification wiring and clears the flag. It then removes the running-task
        /// entry whose task type matches the view's report and whose job id equals reportJobId,
        /// saves the list and sends applicationExit to the caller's client. A Tag that is not a
        /// ViewReport makes the lookup throw into the inner catch.
        /// </summary>
        private void btCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (isReportCancelled)
                {
                    isTaskNotificationNeedsRefresh = true;
                    isReportCancelled = false;
                    Button cancelAction = sender as Button;
                    ViewReport viewReport = cancelAction.Tag as ViewReport;
                    try
                    {
                        RunningTasksDetails TasksDetailsList = RunningTasksDetails.CreateInstance(false);
                        foreach (var Tasks in TasksDetailsList.TasksDetailsList)
                        {
                            if (Tasks.taskType == viewReport.reportResult.ReportInfoModel.TaskType && Tasks.jobId == reportJobId)
                            {
                                TasksDetailsList.TasksDetailsList.Remove(Tasks);
                                TasksDetailsList.Save();
                                // The loop ends right after the removal, so enumeration does not
                                // continue over the changed list, and at most one entry is removed
                                // per click.
                                break;
                            }
                        }

                        Clients.Caller.applicationExit("");

                    }
                    catch (Exception exp)
                    {

                        ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(btCancel_Click), exp);
                    }
                }
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(btCancel_Click), exp);
            }
        }

        /// <summary>
        /// Writes the report's runtime to the displayed ViewReport only when its ReportName
        /// matches, replacing the "Calculating..." text that ProgressStatus sets.
        /// </summary>
        public async Task ProgressStatusRunTime(string ReportName,string TaskType,string Time)
        {
            await Application.Current.Dispatcher.BeginInvoke(
             new Action(() =>
             {
                 try
                 {
                     Home _home = Application.Current.MainWindow as Home;

                     if (_home.GlobalReportsTabControl != null && _home.GlobalReportsTabControl.ReportFrame.Content != null && _home.GlobalReportsTabControl.ReportFrame.Content is ViewReport)
                     {
                         ViewReport viewreport = _home.GlobalReportsTabControl.ReportFrame.Content as ViewReport;
                         if (viewreport.reportResult.ReportName == ReportName)
                         {
                             viewreport.reportResult.RunTimeLabel.Text = Time;
                         }
                     }
                 }
                 catch (Exception exp)
                 {
                     ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(ProgressStatusRunTime), exp);
                 }
             }));

        }

        /// <summary>
        /// Cancel handler for a running snapshot report, attached by ProgressStatus. It re-arms
        /// CanAdd, tells the caller's client to exit and removes the running-task entry matching
        /// the view's task type and job id. It then updates the notifier badge and removes the
        /// matching pane entry. Finally it reloads the snapshot for the view's job id as T101 and
        /// returns the report view to its idle layout, with the progress fields cleared.
        /// </summary>
        public async void SnapshotBtnCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                CanAdd = true;
                Button cancelAction = sender as Button;
                ViewReport viewReport = cancelAction.Tag as ViewReport;

                try
                {
                    Clients.Caller.applicationExit("");


                    RunningTasksDetails TasksDetailsList = RunningTasksDetails.CreateInstance(false);
                    foreach (var Tasks in TasksDetailsList.TasksDetailsList)
                    {
                        if (Tasks.taskType == viewReport.reportResult.ReportInfoModel.TaskType && Tasks.jobId == viewReport.reportResult.jobId)
                        {
                            TasksDetailsList.TasksDetailsList.Remove(Tasks);
                            TasksDetailsList.Save();
                            break;
                        }
                    }
                    Home _home = Application.Current.MainWindow as Home;
                    int count = TasksDetailsList.TasksDetailsList.Count;
                    if (count > 0)
                    {
                        _home.Notifier[0].TaskCount = count;
                    }
                    else
                    {
                        _home.Notifier[0].Visible = Visibility.Collapsed;
                    }

                    // Only the first pane entry with the report's name is removed. If there is
                    // none, null is passed to Remove, and nothing is removed.
                    if (_home.NotifyPane.Count > 0)
                    {
                        NotificationStatusPane notify = _home.NotifyPane.Where(m => m.ReportName == viewReport.reportResult.ReportName).FirstOrDefault();
                        _home.NotifyPane.Remove(notify);
                    }
                }
                catch (Exception exp)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(SnapshotBtnCancel_Click), exp);
                }
                // This runs after the inner try even when that try failed, so the snapshot view is
                // reloaded either way. A failure here goes to the outer catch and leaves the
                // buttons as they were.
                await viewReport.reportResult.ViewSnapshot(viewReport.reportResult.ReportName, "T101", viewReport.reportResult.jobId);
                CanAdd = true;
                viewReport.reportResult.ReloadButton.Visibility = Visibility.Visible;
                viewReport.reportResult.PauseButton.Visibility = Visibility.Visible;
                viewReport.reportResult.CancelReportGrid.Visibility = Visibility.Collapsed;
                viewReport.reportResult.ItemsToProcessText.Text = "";
                viewReport.reportResult.ItemsProcessedText.Text = "";
                viewReport.reportResult.ItemsRemainingText.Text = "";
                viewReport.reportResult.AuditScopeStatusText.Text = "";
                viewReport.reportResult.AuditClassStatusText.Text = "";
                viewReport.reportResult.RunTimeLabel.Text = "";
                viewReport.reportResult.CanCancel.Visibility = Visibility.Visible;
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(MyHub), nameof(SnapshotBtnCancel_Click), exp);
            }
        }
    }
}
