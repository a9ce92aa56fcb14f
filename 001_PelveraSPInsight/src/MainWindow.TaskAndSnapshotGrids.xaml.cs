/*
 * Fills the main window's two grids from disk: saved tasks from the subfolders of the tasks
 * folder, and past runs from the task history table. For each task, snapshot settings are loaded
 * first and live-compare settings only when that returns null. The source scope and list type
 * choose the SharePointObject text that both grids group on. Rows are built off the dispatcher,
 * and each grid is rebound in one dispatcher call that also sets its grouping. LoadAllSnapshot
 * ends by starting LoadTaskList, so refreshing the history also refreshes the task list.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Models;
using Pelvera.SPInsight.Utilities;
using Path = System.IO.Path;

namespace Pelvera.SPInsight
{
    public partial class MainWindow
    {
        #region Grids - Loading

        /// <summary>
        /// Builds one row per subfolder of the tasks folder. Each subfolder name is taken as a task
        /// name, and snapshot settings are tried before live-compare settings. Any exception ends
        /// the load and the grid is shown without the new list.
        /// </summary>
        internal async Task LoadTaskList()
        {
            try
            {
                // Awaiting the dispatcher operation means the folder scan only starts after the
                // busy indicator has run on the UI thread.
                await Application.Current.Dispatcher.BeginInvoke(new Action(StartSearchDisplay));

                List<TaskViewModel> taskList = new List<TaskViewModel>();

                TaskViewModel taskViewModel = null;

                if (Directory.Exists(TaskManagerBase.TasksFolderPath))
                {
                    // Only direct subfolders are read, each as one task, so the grid gets one row
                    // per folder that yields settings.
                    var items = Directory.GetDirectories(TaskManagerBase.TasksFolderPath);
                    foreach (var item in items)
                    {
                        // Keeps the text after the last backslash, e.g. "C:\Tasks\Weekly" gives
                        // "Weekly". If there is no backslash, LastIndexOf returns -1 and the whole
                        // string is kept.
                        var taskName = item.Substring(item.LastIndexOf("\\") + 1);

                        var taskType = "";

                        // The using block disposes the snapshot settings at the end of each
                        // folder; when they are null, the else branch tries the same name as a
                        // live-compare task.
                        using (var snapshotSettings = TaskSettings.CreateInstance(taskName, ""))
                        {
                            if (snapshotSettings != null)
                            {
                                // A fresh manager is made here only to supply the history table
                                // that the history reader below queries.
                                var taskManagerBase = new TaskManagerBase();

                                var taskHistory = new TaskHistoryBase(snapshotSettings.TaskName, snapshotSettings.TaskType);

                                taskHistory.TaskHistoryTable = taskManagerBase.TaskHistoryTable;

                                // The last run time and remarks are looked up by the settings' own
                                // name and type, not by the folder name.
                                var lastRunTime = taskHistory.ReadLastRunTime(snapshotSettings.TaskName, snapshotSettings.TaskType);

                                string taskResult = taskHistory.ReadRemarks(snapshotSettings.TaskName, snapshotSettings.TaskType);

                                // This is a numeric cast between enums, so the text comes from the
                                // SharepointObject member that has the same underlying value as
                                // the source scope.
                                var so = (SharepointObject)snapshotSettings.SourceSite.Scope;

                                taskViewModel = new TaskViewModel();
                                
                                // Chooses the group key: a site scope uses the scope's
                                // SharepointObject name, the Pages and Style libraries get their
                                // own groups, and any other list falls back to the scope name.
                                if (snapshotSettings.SourceSite.Scope == Scope.Site)
                                {
                                    taskViewModel.SharePointObject = so.ToString();
                                }
                                else if (snapshotSettings.SourceSite.ListType == ListType.PagesLibrary)
                                {
                                    taskViewModel.SharePointObject = ListType.PagesLibrary.ToString();
                                }
                                else if (snapshotSettings.SourceSite.ListType == ListType.StyleLibrary)
                                {
                                    taskViewModel.SharePointObject = ListType.StyleLibrary.ToString();
                                }
                                else
                                {
                                    taskViewModel.SharePointObject = so.ToString();
                                }

                                taskViewModel.TaskName = ((TaskBase)snapshotSettings).TaskName;
                                taskViewModel.TaskDescription = snapshotSettings.Description;
                                taskViewModel.LastModified = ((TaskBase)snapshotSettings).LastModified;
                                taskViewModel.LastRunTime = lastRunTime.ToString();
                                taskViewModel.LastRunResult = taskResult;
                                // Tag holds the task type, unlike the history grid, where Tag
                                // holds a folder path.
                                taskViewModel.Tag = ((TaskBase)snapshotSettings).TaskType;
                                // The icon marks the row as a snapshot task; the live-compare
                                // branch uses a different image.
                                taskViewModel.Image = "/Images/takesnapshot.png";
                                taskList.Add(taskViewModel);
                            }
                            else
                            {
                                taskType = "";

                                using (var liveCompareSettings = LiveCompareSettings.CreateInstance(taskName, taskType))
                                {
                                    var taskManagerBase = new TaskManagerBase();

                                    var taskHistory = new TaskHistoryBase(liveCompareSettings.TaskName, liveCompareSettings.TaskType);

                                    taskHistory.TaskHistoryTable = taskManagerBase.TaskHistoryTable;

                                    var lastRunTime = taskHistory.ReadLastRunTime(liveCompareSettings.TaskName, liveCompareSettings.TaskType);

                                    string taskResult = taskHistory.ReadRemarks(liveCompareSettings.TaskName, liveCompareSettings.TaskType);

                                    // Only the first site-details entry is read, so its source
                                    // decides the group for the whole task.
                                    var so = (SharepointObject)liveCompareSettings.SiteDetails[0].SourceSite.Scope;

                                    taskViewModel = new TaskViewModel();
                                    
                                    // Same group-key choice as in the snapshot branch, applied to
                                    // the first site entry's source.
                                    if (liveCompareSettings.SiteDetails[0].SourceSite.Scope == Scope.Site)
                                    {
                                        taskViewModel.SharePointObject = so.ToString();
                                    }
                                    else if (liveCompareSettings.SiteDetails[0].SourceSite.ListType == ListType.PagesLibrary)
                                    {
                                        taskViewModel.SharePointObject = ListType.PagesLibrary.ToString();
                                    }
                                    else if (liveCompareSettings.SiteDetails[0].SourceSite.ListType == ListType.StyleLibrary)
                                    {
                                        taskViewModel.SharePointObject = ListType.StyleLibrary.ToString();
                                    }
                                    else
                                    {
                                        taskViewModel.SharePointObject = so.ToString();
                                    }

                                    taskViewModel.TaskName = liveCompareSettings.TaskName;
                                    taskViewModel.TaskDescription = liveCompareSettings.Description;
                                    taskViewModel.LastModified = liveCompareSettings.LastModified;
                                    taskViewModel.LastRunTime = lastRunTime.ToString();
                                    taskViewModel.LastRunResult = taskResult;
                                    taskViewModel.Tag = liveCompareSettings.TaskType;
                                    // The live-compare icon marks this row, so the user can tell
                                    // the two task kinds apart within a group.
                                    taskViewModel.Image = "/Images/livecompare.png";
                                    taskList.Add(taskViewModel);
                                }
                            }
                        }
                    }
                }

                var blankmodel = new List<TaskViewModel>();

                await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                                  {
                                                      // The grid is pointed at an empty list before the
                                                      // new list is bound, so its old rows are dropped
                                                      // first.
                                                      savedTaskList.ItemsSource = blankmodel;

                                                      savedTaskList.ItemsSource = taskList;

                                                      // The default view of the bound list carries the
                                                      // grouping. Clearing it first leaves exactly one
                                                      // grouping level on SharePointObject.
                                                      var viewItems =
                                                          CollectionViewSource.GetDefaultView(
                                                              savedTaskList.ItemsSource) as CollectionView;

                                                      PropertyGroupDescription groupDescription =
                                                          new PropertyGroupDescription("SharePointObject");
                                                      viewItems.GroupDescriptions.Clear();
                                                      viewItems.GroupDescriptions.Add(groupDescription);
                                                  }));

                // The busy indicator is hidden only after the grid update above has run on the UI
                // thread.
                await Application.Current.Dispatcher.BeginInvoke(new Action(StopSearchDisplay));
            }
            catch(Exception)
            {
                // After an exception, the indicator is hidden without awaiting, and the grid keeps
                // whatever list it was bound to before.
                Application.Current.Dispatcher.BeginInvoke(new Action(StopSearchDisplay));
            }
        }

        /// <summary>
        /// Builds one row per task history record, using the task's current settings to choose its
        /// group and icon, then reloads the task grid. A record whose task settings no longer load
        /// is skipped.
        /// </summary>
        internal async Task LoadAllSnapshot()
        {
            // The history load shows the execution indicator, not the search indicator that the
            // task list uses.
            await Application.Current.Dispatcher.BeginInvoke(new Action(StartExecutionDisplay));

            List<SnapShotViewModel> snapShotList = new List<SnapShotViewModel>();
            
            TaskManagerBase taskManagerBase = null;
            DataTable taskTable = null;
            SnapShotViewModel snapshotViewModel = null;
            DateTime taskStartTime = default(DateTime);
            DateTime taskEndTime = default(DateTime);

            TimeSpan totalTime = default(TimeSpan);
            string taskResult = "";

            taskManagerBase = new TaskManagerBase();

            // The whole history table is read at once; each DataRow below becomes at most one grid
            // row.
            taskTable = taskManagerBase.TaskHistoryTable;

            int count = taskTable != null ? taskTable.Rows.Count : 0;
            
            if (taskTable != null)
            {
                // Rows are handled in the table's order, and that order passes unchanged into the
                // list bound to the grid.
                foreach (DataRow item in taskTable.Rows)
                {
                    string taskName = item["TaskName"].ToString();
                    string taskType = item["TaskType"].ToString();

                    // Times go through their string form and are parsed with Convert.ToDateTime,
                    // so a value that doesn't parse throws and stops the load.
                    taskStartTime = Convert.ToDateTime(item["StartTime"].ToString());
                    taskEndTime = Convert.ToDateTime(item["EndTime"].ToString());
                    // Elapsed time is end minus start, e.g. 10:00:00 to 10:02:30 gives 00:02:30.
                    // An end earlier than the start gives a negative span.
                    totalTime = taskEndTime.Subtract(taskStartTime);
                    taskResult = item["Remarks"].ToString();
                    string sourceDomainUserName = item["SourceDomainUserName"].ToString();
                    var activityTag = item["ActivityLogPath"].ToString();
                    string activityLogSettingsPath = string.Concat(TaskManagerBase.TaskHistoryFolderPath, "\\", activityTag, "\\settings\\Details.xml");

                    var Elapsedtime = totalTime.ToString();

                    // Snapshot settings are loaded with an empty type whatever this row's type is,
                    // while the live-compare fallback below passes the row's task type.
                    using (var snapshotSettings = TaskSettings.CreateInstance(taskName, ""))
                    {
                        if (snapshotSettings != null)
                        {
                            snapshotViewModel = new SnapShotViewModel();

                            var so = (SharepointObject)snapshotSettings.SourceSite.Scope;

                            snapshotViewModel.TaskName = taskName;
                            snapshotViewModel.TaskType = taskType;
                            snapshotViewModel.ElapsedTime = Elapsedtime;
                            snapshotViewModel.StartTime = taskStartTime.ToString();
                            snapshotViewModel.EndTime = taskEndTime.ToString();
                            snapshotViewModel.SharePointObject = so.ToString();

                            // The same group-key rules as in the task list, so a task falls in
                            // matching groups in both grids.
                            if (snapshotSettings.SourceSite.Scope == Scope.Site)
                            {
                                snapshotViewModel.SharePointObject = so.ToString();
                            }
                            else if (snapshotSettings.SourceSite.ListType == ListType.PagesLibrary)
                            {
                                snapshotViewModel.SharePointObject = ListType.PagesLibrary.ToString();
                            }
                            else if (snapshotSettings.SourceSite.ListType == ListType.StyleLibrary)
                            {
                                snapshotViewModel.SharePointObject = ListType.StyleLibrary.ToString();
                            }
                            else
                            {
                                snapshotViewModel.SharePointObject = so.ToString();
                            }
                            
                            snapshotViewModel.Status = taskResult;

                            // Tag holds this run's history folder, e.g. the history folder path
                            // joined with an activity tag "Run1" gives "<history folder>\Run1".
                            snapshotViewModel.Tag = Path.Combine(TaskManagerBase.TaskHistoryFolderPath, activityTag);
                            snapshotViewModel.Image = "/Images/takesnapshot.png";

                            snapShotList.Add(snapshotViewModel);
                        }
                        else
                        {
                            using (var liveCompareSettings = LiveCompareSettings.CreateInstance(taskName, taskType))
                            {
                                // A row whose task loads as neither kind is skipped. Leaving the
                                // using block with a null resource disposes nothing.
                                if (liveCompareSettings == null)
                                {
                                    continue;
                                }

                                // Here the group key is always the scope's SharepointObject name;
                                // this branch doesn't check for the Pages or Style libraries.
                                var so = (SharepointObject)liveCompareSettings.SiteDetails[0].SourceSite.Scope;

                                snapshotViewModel = new SnapShotViewModel();
                                snapshotViewModel.TaskName = taskName;
                                snapshotViewModel.TaskType = taskType;
                                snapshotViewModel.ElapsedTime = Elapsedtime;
                                snapshotViewModel.StartTime = taskStartTime.ToString();
                                snapshotViewModel.EndTime = taskEndTime.ToString();
                                snapshotViewModel.SharePointObject = so.ToString();

                                snapshotViewModel.Status = taskResult;

                                // Live-compare rows point their Tag at the same history-folder
                                // location as snapshot rows.
                                snapshotViewModel.Tag = Path.Combine(TaskManagerBase.TaskHistoryFolderPath, activityTag);
                                snapshotViewModel.Image = "/Images/livecompare.png";

                                snapShotList.Add(snapshotViewModel);
                            }
                        }
                    }
                }

                // The grid is rebound only when a history table was returned; with a null table,
                // the grid keeps its previous rows.
                var blankmodel = new List<SnapShotViewModel>();

                // Rebinding and grouping happen together in one UI-thread call, so the grid never
                // shows the new list ungrouped.
                await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                                        {
                                                            snapshotList.ItemsSource = blankmodel;

                                                            snapshotList.ItemsSource = snapShotList;

                                                            var viewItems =
                                                                CollectionViewSource.GetDefaultView(
                                                                    snapshotList.ItemsSource) as
                                                                CollectionView;

                                                            PropertyGroupDescription groupDescription =
                                                                new PropertyGroupDescription("SharePointObject");
                                                            viewItems.GroupDescriptions.Clear();
                                                            viewItems.GroupDescriptions.Add(groupDescription);
                                                        }));
            }

            // The execution indicator is hidden once the history grid has been rebound or left as
            // it was.
            await Application.Current.Dispatcher.BeginInvoke(new Action(StopExecutionDisplay));

            // The task-list reload is started but not awaited, so this method's task can finish
            // while the task grid is still loading under its own search indicator.
            LoadTaskList();
        }

        #endregion
    }
}
