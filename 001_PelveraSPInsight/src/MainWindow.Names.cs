using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// The main window's elements (MainWindow.Elements.cs, by connection id) under the other
    /// names its pieces and the hub use, and the task list helpers they call. The window is laid
    /// out as: the start screen (startScreen) and the main grid (mainWindowGrid) with the ribbon (mainRibbon); in the main
    /// grid, taskPaneGrid splits the task tabs (taskTabsBorder/taskTabs) from the running-task log pane (logPaneBorder: logPaneGrid with
    /// the log list taskLogList) by the splitter logSplitter; the nine side panels of the ribbon's views
    /// (gob ... goj) follow.
    /// </summary>
    public partial class MainWindow
    {
        /// <summary>The task tabs (runners, results, settings).</summary>
        internal TabControl tabMaintain
        {
            get { return taskTabs; }
        }

        internal TabControl TabList
        {
            get { return taskTabs; }
        }

        internal TabControl m_TabControl
        {
            get { return taskTabs; }
        }

        internal TabControl tabControlActionPanels
        {
            get { return taskTabs; }
        }

        /// <summary>The snapshot list.</summary>
        internal System.Windows.Controls.ListView UITabs
        {
            get { return snapshotList; }
        }

        /// <summary>The running-task log list (its DataContext is the list of TaskStatusMonitor).</summary>
        internal System.Windows.Controls.ListView TaskListControl
        {
            get { return taskLogList; }
        }

        internal System.Windows.Controls.ListView TaskLog
        {
            get { return taskLogList; }
        }

        /// <summary>The saved task list.</summary>
        internal System.Windows.Controls.ListView memberList
        {
            get { return savedTaskList; }
        }

        internal Microsoft.Windows.Controls.Ribbon.Ribbon tsRibbon
        {
            get { return mainRibbon; }
        }

        /// <summary>The start screen and the main grid.</summary>
        internal Grid HomeScreen
        {
            get { return startScreen; }
        }

        internal Grid StartPanel
        {
            get { return startScreen; }
        }

        internal Grid MainGrid
        {
            get { return mainWindowGrid; }
        }

        internal Grid ResultHost
        {
            get { return mainWindowGrid; }
        }

        /// <summary>The grid of the task tabs and the log pane, and its parts.</summary>
        internal Grid snapShotAnalyzerGrid
        {
            get { return taskPaneGrid; }
        }

        internal Border snapShotAnalyzer
        {
            get { return taskTabsBorder; }
        }

        internal GridSplitter PropertiesSplitter_Copy
        {
            get { return logSplitter; }
        }

        internal Border rightPane
        {
            get { return logPaneBorder; }
        }

        internal Border TasksPanel
        {
            get { return logPaneBorder; }
        }

        internal Grid snapShotTaskRunnerLogView
        {
            get { return logPaneGrid; }
        }

        internal Grid MyProfile_Copy
        {
            get { return logPaneGrid; }
        }

        internal Border snapShotTaskRunnerLogBorder
        {
            get { return logHeaderBorder; }
        }

        internal Border LogoPanel
        {
            get { return logHeaderBorder; }
        }

        /// <summary>The side panels of the ribbon's views, in the order of the window.</summary>
        internal DockPanel NewSnapshotPanel
        {
            get { return gob; }
        }

        internal DockPanel NewComparePanel
        {
            get { return god; }
        }

        internal DockPanel SnapshotListPanel
        {
            get { return goe; }
        }

        internal DockPanel CompareListPanel
        {
            get { return gof; }
        }

        internal DockPanel ScheduleListPanel
        {
            get { return gog; }
        }

        internal DockPanel PropertiesPanel
        {
            get { return goh; }
        }

        internal DockPanel SettingsPanel
        {
            get { return KoKYUZ; }
        }

        internal DockPanel HistoryPanel
        {
            get { return WSM71; }
        }

        internal DockPanel HelpPanel
        {
            get { return goj; }
        }

        /// <summary>True once CheckSqlSettings has found the stored SQL settings.</summary>
        public bool _isConfigurationCompleted { get; set; }

        /// <summary>The count label of the task list.</summary>
        internal System.Windows.Controls.Label tasklabel = new System.Windows.Controls.Label();

        /// <summary>The number of saved tasks in the task list.</summary>
        internal int activeTaskCount
        {
            get { return savedTaskList.Items.Count; }
        }

        private void btnSelectAll_Click(object sender, RoutedEventArgs e)
        {
            savedTaskList.SelectAll();
        }

        private void btnUnselectAll_Click(object sender, RoutedEventArgs e)
        {
            savedTaskList.UnselectAll();
        }

        /// <summary>Deletes the tasks selected in the task list, then reloads the list.</summary>
        private async Task DeleteSelectedTask()
        {
            List<TaskViewModel> selected = null;
            await Dispatcher.BeginInvoke(new Action(() => selected = savedTaskList.SelectedItems.OfType<TaskViewModel>().ToList()));
            TaskManagerBase taskManager = new TaskManagerBase();
            foreach (TaskViewModel task in selected)
            {
                taskManager.DeleteTask(task.TaskName);
            }
            await LoadTaskList();
        }

        /// <summary>Deletes the files left in the temporary folder.</summary>
        private async Task TempFileDeletion()
        {
            await Task.Run(() =>
            {
                foreach (string file in Directory.GetFiles(TaskManagerBase.TempFolderPath))
                {
                    try
                    {
                        File.Delete(file);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "TempFileDeletion", file, ex.Message);
                    }
                }
            });
        }

        /// <summary>
        /// Goes back to a snapshot task from its run in the snapshot list: the task's saved
        /// settings open in the snapshot editor, from where it can be changed and run again.
        /// </summary>
        private void RevertToSnapShot(string taskName)
        {
            EditTask(taskName, TaskType.T101);
        }

        /// <summary>The history folder of a run in the snapshot list (empty for any other item).</summary>
        private string ExtractActivityTag(object snapshotItem)
        {
            SnapShotViewModel snapshot = snapshotItem as SnapShotViewModel;
            return snapshot == null ? string.Empty : snapshot.Tag;
        }

        /// <summary>The list nodes of a compare result: one per part of a list the compare tracks.</summary>
        private static readonly KeyValuePair<string, SPTreeNodeType>[] ListTreeNodes =
        {
            new KeyValuePair<string, SPTreeNodeType>("Columns", SPTreeNodeType.Columns),
            new KeyValuePair<string, SPTreeNodeType>("Views", SPTreeNodeType.Views),
            new KeyValuePair<string, SPTreeNodeType>("Content Types", SPTreeNodeType.ListContentTypes),
            new KeyValuePair<string, SPTreeNodeType>("Forms", SPTreeNodeType.Forms),
            new KeyValuePair<string, SPTreeNodeType>("Event Receivers", SPTreeNodeType.ListEventReceivers),
            new KeyValuePair<string, SPTreeNodeType>("User Custom Actions", SPTreeNodeType.UserCustomActions),
            new KeyValuePair<string, SPTreeNodeType>("Workflow Associations", SPTreeNodeType.WorkFlowAssociations),
            new KeyValuePair<string, SPTreeNodeType>("Permissions", SPTreeNodeType.ListPermissions),
            new KeyValuePair<string, SPTreeNodeType>("Content with Metadata", SPTreeNodeType.ContentMetaData),
            new KeyValuePair<string, SPTreeNodeType>("Web Parts", SPTreeNodeType.ListWebParts),
        };

        /// <summary>The site nodes of a compare result: one per part of a site the compare tracks.</summary>
        private static readonly KeyValuePair<string, SPTreeNodeType>[] SiteTreeNodes =
        {
            new KeyValuePair<string, SPTreeNodeType>("Features", SPTreeNodeType.Features),
            new KeyValuePair<string, SPTreeNodeType>("Site Columns", SPTreeNodeType.SiteColumns),
            new KeyValuePair<string, SPTreeNodeType>("Groups", SPTreeNodeType.Groups),
            new KeyValuePair<string, SPTreeNodeType>("Site Content Types", SPTreeNodeType.SiteContentTypes),
            new KeyValuePair<string, SPTreeNodeType>("Site Templates", SPTreeNodeType.SiteTemplates),
            new KeyValuePair<string, SPTreeNodeType>("List Templates", SPTreeNodeType.ListTemplates),
            new KeyValuePair<string, SPTreeNodeType>("Permissions", SPTreeNodeType.SitePermissions),
            new KeyValuePair<string, SPTreeNodeType>("Permission Levels", SPTreeNodeType.PermissionLevels),
            new KeyValuePair<string, SPTreeNodeType>("Web Parts", SPTreeNodeType.WebParts),
            new KeyValuePair<string, SPTreeNodeType>("Lists", SPTreeNodeType.Lists),
        };

        private static TreeViewItemData CreateTreeNode(KeyValuePair<string, SPTreeNodeType> node, string url, string image)
        {
            return new TreeViewItemData
            {
                Title = node.Key,
                TreeViewItemType = node.Value,
                Url = url,
                Image = image,
                Children = new ObservableCollection<TreeViewItemData>()
            };
        }

        /// <summary>Adds the nodes of a compared list or library under its node.</summary>
        private static void AddListTreeViewItems(TreeViewItemData listNode, string url)
        {
            foreach (KeyValuePair<string, SPTreeNodeType> node in ListTreeNodes)
            {
                listNode.Children.Add(CreateTreeNode(node, url, @"../Images/itgen.png"));
            }
        }

        internal void AddListTreeViewItems(ref TreeViewItemData listNode, LiveCompareSettingsSite site)
        {
            AddListTreeViewItems(listNode, site.SourceSite.URL);
        }

        internal void AddListTreeViewItems(ref TreeViewItemData listNode, TaskSettings task)
        {
            AddListTreeViewItems(listNode, task.SourceSite.URL);
        }

        /// <summary>Adds the nodes of a compared site to the list of site nodes.</summary>
        private static void AddSiteTreeViewItems(List<TreeViewItemData> siteNodes, string url)
        {
            foreach (KeyValuePair<string, SPTreeNodeType> node in SiteTreeNodes)
            {
                siteNodes.Add(CreateTreeNode(node, url, @"/Images/SharePointFoundation16.png"));
            }
        }

        internal void AddSiteTreeViewItems(ref List<TreeViewItemData> siteNodes, LiveCompareSettingsSite site)
        {
            AddSiteTreeViewItems(siteNodes, site.SourceSite.URL);
        }

        internal void AddSiteTreeViewItems(ref List<TreeViewItemData> siteNodes, TaskSettings task)
        {
            AddSiteTreeViewItems(siteNodes, task.SourceSite.URL);
        }
    }
}
