/*
 * Lists past live-compare runs from the task history table and lets the user search, open, inspect
 * and delete them. Loading runs on a thread-pool task and reads each history row plus that run's
 * Details.xml settings file into a CompareHistoryCollectionModel. All control changes go back
 * through the dispatcher, and the grid and wait control are swapped while work runs. Opening a run
 * replaces the host's viewResult page, then builds a tree view of the run into it before
 * navigating there. Deleting asks for confirmation, removes each selected run's history folder and
 * reloads the list.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Interop;
using System.Xml.XPath;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Models;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.Utilities;

namespace Pelvera.SPInsight.Pages
{
    public partial class CompareHistoryPage : Page
    {
        /// <summary>
        /// Host object: its PageFrame receives every navigation from this page, and its viewResult
        /// is replaced each time a run is opened.
        /// </summary>
        internal LiveCompare _liveCompare = null;
        /// <summary>
        /// Main window cast to Home. It is used for the status text and as the owner of the confirm
        /// dialog, and it is null if the main window is not a Home.
        /// </summary>
        Home Home1;
        /// <summary>
        /// The list is not loaded here but in the Loaded handler, after the named controls exist in
        /// the visual tree.
        /// </summary>
        public CompareHistoryPage(LiveCompare liveCompare)
        {
            InitializeComponent();
            Loaded += LoadSnapshot_Loaded;
            _liveCompare = liveCompare;
            Home1 = System.Windows.Application.Current.MainWindow as Home;
        }
        /// <summary>
        /// Runs each time Loaded fires. LoadAllSnapshot returns as soon as its task is queued, so
        /// the status text is set while the list is still loading.
        /// </summary>
        private void LoadSnapshot_Loaded(object sender, RoutedEventArgs e)
        {
            LoadAllSnapshot();
            Home1.TaskRunningStatus.Text = "Collecting Task Details...";
        }
        /// <summary>
        /// Builds and stores the new CompareViewResult before calling the CompareViewResult method,
        /// because that method inserts its tree into HomePage.LiveCompareTask.viewResult. The
        /// constructor takes (name, type, jobId), while the method takes (name, jobId, type).
        /// </summary>
        private void viewResult_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                CompareHistoryCollectionModel selectedItems = HistoryListView.SelectedItem as CompareHistoryCollectionModel;
                if (selectedItems != null)
                {
                    _liveCompare.viewResult = new CompareViewResult(_liveCompare, selectedItems.TaskName, selectedItems.TaskType, selectedItems.JobId);
                    CompareViewResult(selectedItems.TaskName, selectedItems.JobId, selectedItems.TaskType);
                    _liveCompare.PageFrame.Navigate(_liveCompare.viewResult);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "viewResult_Click", ex.Message);
            }
        }

        /// <summary>
        /// Discards the current list and rebuilds it from the history table.
        /// </summary>
        private void Refresh_Click(object sender, RoutedEventArgs e)
        {
            LoadAllSnapshot();
        }
        /// <summary>
        /// Returns at once; the work runs in Task.Run and only touches controls through
        /// Dispatcher.BeginInvoke. A row whose Details.xml deserializes to null is left out. An
        /// exception from any row leaves the foreach for the outer catch, so the list shown before
        /// the call stays in place.
        /// </summary>
        public void LoadAllSnapshot()
        {
            Task.Run(async () =>
            {
                // Built only on the worker thread and handed to the ListView in a single
                // dispatcher call, so the control never sees a half-filled list.
                List<CompareHistoryCollectionModel> snapShotList = new List<CompareHistoryCollectionModel>();
                try
                {
                    // Awaiting the BeginInvoke operation makes the wait control show before any
                    // history is read.
                    await Dispatcher.BeginInvoke((Action)(() =>
                    {
                        gridMain.Visibility = System.Windows.Visibility.Collapsed;
                        WaitControl.Visibility = System.Windows.Visibility.Visible;
                    }));
                    TaskManagerBase CompareHistory = null;
                    DataTable compareHistoryTable = null;
                    CompareHistoryCollectionModel snapShotHistory = null;
                    DateTime StartTime = default(DateTime);
                    DateTime EndTime = default(DateTime);

                    CompareHistory = new TaskManagerBase();
                    // When the table is null, nothing is listed, and only the finally block
                    // restores the grid.
                    compareHistoryTable = CompareHistory.TaskHistoryTable;
                    if (compareHistoryTable != null)
                    {
                        foreach (DataRow row in compareHistoryTable.Rows)
                        {
                            string name = row["TaskName"].ToString();
                            string type = row["TaskType"].ToString();
                            // Times are stored as text and parsed with Convert.ToDateTime under
                            // the current culture. A value that cannot be parsed throws and ends
                            // the whole load.
                            StartTime = Convert.ToDateTime(row["StartTime"].ToString());
                            EndTime = Convert.ToDateTime(row["EndTime"].ToString());
                            TimeSpan diffTime = EndTime.Subtract(StartTime);
                            string Status = row["Remarks"].ToString();
                            string sourcedomainusername = row["SourceDomainUserName"].ToString();
                            // ActivityLogPath holds the run's folder name under
                            // TaskHistoryFolderPath. For example, with folder path C:\H and tag
                            // T1, detailspath becomes C:\H\T1\settings\Details.xml.
                            string tag = row["ActivityLogPath"].ToString();

                            string JobId = row["JobId"].ToString();
                            string detailspath = TaskManagerBase.TaskHistoryFolderPath + @"\" + tag + @"\settings\Details.xml";

                            // Deserialized outside the try, so the finally below disposes it
                            // whether or not the model is built.
                            LiveCompareSettings liveCompareDetails = XmlSerializationManager<LiveCompareSettings>.Deserialize(detailspath);
                            try
                            {

                                if (liveCompareDetails != null)
                                {
                                    snapShotHistory = new CompareHistoryCollectionModel();
                                    // SiteDetails[0] gives the source URL and scope, and
                                    // SiteDetails[1].SourceSite gives the target URL. Fewer than
                                    // two entries throws. Scope is cast to SharepointObject, and
                                    // its ToString text is shown.
                                    SharepointObject sharePointObject = (SharepointObject)liveCompareDetails.SiteDetails[0].SourceSite.Scope;
                                    snapShotHistory.TaskName = name;
                                    snapShotHistory.TaskType = type;
                                    snapShotHistory.StartTime = StartTime.ToString();
                                    snapShotHistory.EndTime = EndTime.ToString();
                                    snapShotHistory.SharePointObject = sharePointObject.ToString();
                                    snapShotHistory.SourceUrl = liveCompareDetails.SiteDetails[0].SourceSite.URL;

                                    snapShotHistory.TargetUrl = liveCompareDetails.SiteDetails[1].SourceSite.URL;
                                    snapShotHistory.JobId = JobId;
                                    snapShotHistory.Status = Status;
                                    snapShotHistory.ActivityPath = tag;
                                    // Tag holds the full folder path. LoadTaskActivityFolder opens
                                    // it and RemoveTaskInsances deletes it, while ActivityPath
                                    // keeps only the folder name.
                                    snapShotHistory.Tag = Path.Combine(TaskManagerBase.TaskHistoryFolderPath, tag);
                                    snapShotHistory.Image = "/Images/takesnapshot.png";
                                    snapShotList.Add(snapShotHistory);
                                }
                            }
                            finally { if (liveCompareDetails != null) liveCompareDetails.Dispose(); }
                        }
                        // The filter is set on the default view of the new list. Each load
                        // replaces ItemsSource, so the filter is attached again here every time.
                        await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                        {
                            HistoryListView.ItemsSource = snapShotList;
                            HistoryListView.Items.Refresh();
                            var view = (CollectionView)CollectionViewSource.GetDefaultView(HistoryListView.ItemsSource);
                            view.Filter = HistoryFilter;
                        }));
                        // The finally block repeats this swap, so the grid also comes back after
                        // an error or when the table is null.
                        await Dispatcher.BeginInvoke((Action)(() =>
                        {
                            gridMain.Visibility = System.Windows.Visibility.Visible;
                            WaitControl.Visibility = System.Windows.Visibility.Collapsed;
                        }));
                    }
                }
                catch (Exception ex)
                {
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "LoadAllSnapshot", ex.Message);
                }
                finally
                {
                    await Dispatcher.BeginInvoke((Action)(() =>
                    {
                        gridMain.Visibility = System.Windows.Visibility.Visible;
                        WaitControl.Visibility = System.Windows.Visibility.Collapsed;
                    }));
                }
            });
        }
        /// <summary>
        /// Empty search text shows every item. Otherwise an item stays if TaskName or SourceUrl
        /// contains the text, using ordinal, case-sensitive matching: "Site" keeps "MySite" but not
        /// "mysite". An exception, such as from a null SourceUrl, hides the item.
        /// </summary>
        private bool HistoryFilter(object item)
        {
            try
            {
                if (String.IsNullOrEmpty(TheField.Text))
                    return true;
                else
                    return ((item as CompareHistoryCollectionModel).TaskName.Contains(TheField.Text) || (item as CompareHistoryCollectionModel).SourceUrl.Contains(TheField.Text));
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "HistoryFilter", ex.Message);
                return false;
            }

        }

        private void btnLoadTaskActivityFolder_Click(object sender, RoutedEventArgs e)
        {
            LoadTaskActivityFolder();
        }
        /// <summary>
        /// Starts the selected run's full folder path through the shell, which opens it in the
        /// default file browser. With no selection nothing happens.
        /// </summary>
        public void LoadTaskActivityFolder()
        {
            try
            {
                CompareHistoryCollectionModel selectedItems = null;
                selectedItems = HistoryListView.SelectedItem as CompareHistoryCollectionModel;
                if (selectedItems != null)
                {
                    string foldername = selectedItems.Tag.ToString();
                    System.Diagnostics.Process.Start(foldername);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "LoadTaskActivityFolder", ex.Message);
            }
        }


        private void HistoryListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {


        }
        /// <summary>
        /// Same steps as viewResult_Click, but without the null check. With no selection, the
        /// resulting exception is caught and logged.
        /// </summary>
        private void HistoryListView_MouseDoubleClickViewReport(object sender, MouseButtonEventArgs e)
        {
            try
            {
                CompareHistoryCollectionModel selectedItems = HistoryListView.SelectedItem as CompareHistoryCollectionModel;
                _liveCompare.viewResult = new CompareViewResult(_liveCompare, selectedItems.TaskName, selectedItems.TaskType, selectedItems.JobId);
                CompareViewResult(selectedItems.TaskName, selectedItems.JobId, selectedItems.TaskType);
                _liveCompare.PageFrame.Navigate(_liveCompare.viewResult);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "HistoryListView_MouseDoubleClick", ex.Message);
            }
        }

        /// <summary>
        /// Confirmation, deletion and reload all happen in RemoveTaskInsances. Only exceptions
        /// raised before its background task starts reach this catch.
        /// </summary>
        private void Delele_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                RemoveTaskInsances();
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "Delele_Click", ex.Message);
            }
        }

        /// <summary>
        /// Shows ConfirmClose modally with the main window as its native owner, set through
        /// WindowInteropHelper, so it stays over the app. It returns whatever Result the dialog
        /// set, and None if it set none.
        /// </summary>
        public MessageBoxResult CloseAction(string message)
        {

            MessageBoxResult result = MessageBoxResult.None;
            Pelvera.SPInsight.UserControls.ConfirmClose Confirm = new ConfirmClose();
            Confirm.MessageText.Text = message;
            WindowInteropHelper wih = new WindowInteropHelper(Confirm);
            wih.Owner = new WindowInteropHelper(Home1).Handle;
            Confirm.ShowDialog();
            result = Confirm.Result;
            return result;
        }
        /// <summary>
        /// With nothing selected it returns without asking. Several items get a generic question;
        /// one item gets a question that names its ReportName.
        /// </summary>
        public void RemoveTaskInsances()
        {
            System.Collections.IList items = (System.Collections.IList)HistoryListView.SelectedItems;
            string messageText = "";
            if (items.Count == 0) { return; }
            if (items.Count > 1) { messageText = "Are you sure you want to remove the selected reports from the report history?"; }
            else
            {
                CompareHistoryCollectionModel shortTaskReport = HistoryListView.SelectedItem as CompareHistoryCollectionModel;
                messageText = "Are you sure you want to remove the report history '" + shortTaskReport.ReportName + "' ?";
            }
            // Any result other than No or None goes ahead with the delete. None means the dialog
            // closed without a choice.
            MessageBoxResult confirmResult = CloseAction(messageText);
            if (confirmResult != MessageBoxResult.No && confirmResult != MessageBoxResult.None)
            {
                // Written inside a dispatcher call and read on the worker thread after the await,
                // so the count comes from the UI thread.
                int ItemsCount = 0;
                // Deleting runs off the UI thread. The method returns right after the
                // confirmation, before any folder is removed.
                Task.Run(async () =>
                {
                    try
                    {
                        await Dispatcher.BeginInvoke((Action)(() => gridMain.Visibility = Visibility.Collapsed));
                        await Dispatcher.BeginInvoke((Action)(() => WaitControl.Visibility = Visibility.Visible));
                        await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() => ItemsCount = HistoryListView.SelectedItems.Count));
                        if (ItemsCount > 0)
                        {
                            // Each pass reads SelectedItems[i] on the UI thread and then deletes
                            // on the worker thread. A failure for one item is logged and the loop
                            // goes on to the next.
                            for (int i = 0; i < ItemsCount; i++)
                            {
                                try
                                {
                                    string activityTag = "";
                                    await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                                    {
                                        CompareHistoryCollectionModel history = HistoryListView.SelectedItems[i] as CompareHistoryCollectionModel;
                                        activityTag = history.Tag;
                                    }));
                                    // Tag is the full history folder path built in
                                    // LoadAllSnapshot.
                                    TaskManagerBase.DeleteTaskHistoryFolder(activityTag, true);
                                }
                                catch (Exception e)
                                {
                                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("compareHistoryPage", "Remove TaskInstance", e.Message);
                                }
                            }
                            // Starts a separate background reload that rebuilds the list from the
                            // history table. It returns before that reload ends, so the lines
                            // below run while it is still working.
                            LoadAllSnapshot();
                        }
                        await Dispatcher.BeginInvoke((Action)(() => WaitControl.Visibility = Visibility.Collapsed));
                        await Dispatcher.BeginInvoke((Action)(() => gridMain.Visibility = Visibility.Visible));
                    }
                    catch (Exception ex1)
                    {
                        Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "Remove TaskInstance", ex1.Message);
                    }
                });
            }
        }

        /// <summary>
        /// ActivityErrorLog receives the model directly, and RetrieveActivityLog is called on this
        /// thread before navigation.
        /// </summary>
        private void activityLog_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                CompareHistoryCollectionModel selectedItem = HistoryListView.SelectedItem as CompareHistoryCollectionModel;

                // The log page is built from the selected item even when nothing is selected, and
                // RetrieveActivityLog must run before navigating to it.
                ActivityErrorLog activityLog = new ActivityErrorLog(selectedItem);
                if (activityLog != null)
                {
                    activityLog.RetrieveActivityLog();
                    _liveCompare.PageFrame.Navigate(activityLog);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "activityLog_Click", ex.Message);
            }
        }

        /// <summary>
        /// Return reapplies the filter to the current text. Escape empties the box first, so the
        /// filter then shows all items.
        /// </summary>
        private void TheField_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    CollectionViewSource.GetDefaultView(HistoryListView.ItemsSource).Refresh();
                }
                else if (e.Key == Key.Escape)
                {
                    TheField.Clear();
                    CollectionViewSource.GetDefaultView(HistoryListView.ItemsSource).Refresh();
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ComparehistoryPage", "TheField_KeyDown", ex.Message);
            }
        }

        /// <summary>
        /// Does nothing unless HomePage and its LiveCompareTask exist. Each comma-separated job id
        /// becomes an InventorySettings paired by position with SiteDetails. For example, "12,13"
        /// yields id 12 with SiteDetails[0] and id 13 with SiteDetails[1]. Every child gets the
        /// same StartTime attribute from TaskHistory.xml. A non-numeric id, or more ids than
        /// SiteDetails entries, throws and is logged.
        /// </summary>
        public void CompareViewResult(string TaskName, string jobId, string TaskType)
        {
            try
            {
                Home mainwindow = System.Windows.Application.Current.MainWindow as Home;
                if (mainwindow.HomePage != null && mainwindow.HomePage.LiveCompareTask != null)
                {
                    List<TreeViewItemData> TreeOfTreeViewItemDatas = null;
                    List<TreeViewItemData> childTreeOfTreeViewItemDatas = null;
                    LiveCompareSettings task;
                    List<InventorySettings> children = new List<InventorySettings>();
                    string listType = "";
                    task = GetLiveCompareSettings(TaskName, TaskType, jobId);
                    XPathDocument doc = GetHistoryFile(TaskName, TaskType, jobId);
                    XPathNavigator xv = doc.CreateNavigator();
                    int i = 0;
                    string[] ids = jobId.Split(',').ToArray();
                    foreach (string id in ids)
                    {
                        InventorySettings temp = new InventorySettings();
                        temp.UniqueId = Convert.ToInt32(id);
                        temp.TaskStarted = Convert.ToDateTime(xv.SelectSingleNode("//TaskHistory/@StartTime").Value);
                        temp.TaskName = task.TaskName;
                        temp.Scope = task.SiteDetails[i].SourceSite.Scope;
                        temp.JobType = task.TaskType;
                        temp.NodeText = task.SiteDetails[i].SourceSite.URL;
                        children.Add(temp);
                        i++;
                    }

                    // Only when the source scope equals 3 is the source ListType name read. A
                    // ListType of "Library" or "List" selects the list-shaped tree below; any
                    // other case builds the site tree.
                    if (task.SiteDetails[0].SourceSite.Scope == 3)
                    {
                        listType = task.SiteDetails[0].SourceSite.ListType.ToString();
                    }
                    // The TreeListView wraps the children and the LiveCompareTask. The
                    // TreeViewUserControl built from it is later inserted into its grdTree.
                    TreeListView profiletreelistview = new TreeListView(children, mainwindow.HomePage.LiveCompareTask);
                    {
                        TreeViewUserControl _treeview = new TreeViewUserControl(profiletreelistview);
                        {
                            TreeViewItemData tree;
                            // The list root is passed by ref to AddListTreeViewItems, which fills
                            // it in place. The site branch collects children into a separate list
                            // through AddSiteTreeViewItems and then wraps them in the root's
                            // ObservableCollection.
                            if (listType == "Library" || listType == "List")
                            {
                                tree = new TreeViewItemData();
                                tree.Title = "List and Library";
                                tree.Image = "../Images/itgen.png";
                                tree.TreeViewItemType = SPTreeNodeType.ListAndLibrarie;
                                tree.Expand = true;
                                tree.Children = new ObservableCollection<TreeViewItemData>();
                                childTreeOfTreeViewItemDatas = new List<TreeViewItemData>();
                                mainwindow.AddListTreeViewItems(ref tree, task.SiteDetails[0]);
                                TreeOfTreeViewItemDatas = new List<TreeViewItemData>();
                                TreeOfTreeViewItemDatas.Add(tree);

                            }
                            else
                            {
                                tree = new TreeViewItemData();
                                tree.Image = "/Images/SharePointFoundation16.png";
                                tree.Title = "Site";
                                tree.TreeViewItemType = SPTreeNodeType.WebSite;
                                tree.Expand = true;
                                childTreeOfTreeViewItemDatas = new List<TreeViewItemData>();
                                mainwindow.AddSiteTreeViewItems(ref childTreeOfTreeViewItemDatas, task.SiteDetails[0]);
                                tree.Children = new ObservableCollection<TreeViewItemData>(childTreeOfTreeViewItemDatas);
                                TreeOfTreeViewItemDatas = new List<TreeViewItemData>();
                                TreeOfTreeViewItemDatas.Add(tree);
                            }

                            // ItemsSource is cleared before being assigned, so the tree control
                            // drops any earlier items before binding the new one-root list.
                            _treeview.treeView.ItemsSource = null;
                            _treeview.treeView.ItemsSource = TreeOfTreeViewItemDatas;
                            _treeview.treeView.Items.Refresh();
                            profiletreelistview.grdTree.Children.Insert(0, _treeview);
                            // Inserted at index 0 of the viewResult page, which callers replace
                            // just before calling this. The next lines show compareReport, hide
                            // startComparison and show the footer.
                            mainwindow.HomePage.LiveCompareTask.viewResult.viewResultGrid.Children.Insert(0, profiletreelistview);
                            mainwindow.HomePage.LiveCompareTask.compareReport.Visibility = System.Windows.Visibility.Visible;
                            mainwindow.HomePage.LiveCompareTask.startComparison.Visibility = System.Windows.Visibility.Collapsed;
                            mainwindow.HomeFooter.Visibility = System.Windows.Visibility.Visible;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MyHub", "CompareTaskRunnerExit", ex);
            }

        }


        /// <summary>
        /// Get Live Compare Settings from the task history
        /// </summary>
        public LiveCompareSettings GetLiveCompareSettings(string taskName, string taskType, string jobId)
        {
            // Resolves the run's folder through GetHistoryPath and reads its settings file from
            // the settings subfolder. It returns null if deserialization yields null. Otherwise
            // TaskSettingsPath is set to that folder before Read is called.
            LiveCompareSettings task = null;
            TaskHistoryBase _compareManager = new Pelvera.SPInsight.Core.TaskHistoryBase(taskName, taskType);
            string activityTag = _compareManager.GetHistoryPath(taskName, taskType, jobId);
            string taskHistoryPath = Pelvera.SPInsight.Core.TaskManagerBase.TaskHistoryFolderPath + @"\" + activityTag + @"\settings";
            string taskFile = TaskBase.GetTaskSettingsFile(taskName, taskHistoryPath);
            task = XmlSerializationManager<LiveCompareSettings>.Deserialize(taskFile);
            if (task != null)
            {
                task.TaskSettingsPath = taskHistoryPath;
                task.Read();
            }
            return task;
        }

        /// <summary>
        /// Get Task History File
        /// </summary>
        public XPathDocument GetHistoryFile(string taskName, string taskType, string jobId)
        {
            // Uses the same folder lookup as GetLiveCompareSettings but loads TaskHistory.xml. A
            // missing file makes the XPathDocument constructor throw to the caller.
            XPathDocument doc = null;
            TaskHistoryBase _compareManager = new TaskHistoryBase(taskName, taskType);
            string activityTag = _compareManager.GetHistoryPath(taskName, taskType, jobId);
            string taskHistoryPath = Pelvera.SPInsight.Core.TaskManagerBase.TaskHistoryFolderPath + @"\" + activityTag + @"\TaskHistory.xml";
            doc = new XPathDocument(taskHistoryPath);
            return doc;
        }

        /// <summary>
        /// Shows the clear-search button while the box holds at least one character, and hides it
        /// when the box is empty.
        /// </summary>
        private void TheField_SelectionChanged(object sender, RoutedEventArgs e)
        {
            try
            {
                if (TheField.Text.Length >= 1)
                {
                    ClearSearch.Visibility = Visibility.Visible;
                }
                else
                {
                    ClearSearch.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "TheField_SelectionChanged", ex.Message);
            }

        }

        /// <summary>
        /// Same as Escape in the search box: clears the text, so the refreshed view shows every
        /// item.
        /// </summary>
        private void closeButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                TheField.Clear();
                CollectionViewSource.GetDefaultView(HistoryListView.ItemsSource).Refresh();
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ComparehistoryPage", "closeButton_Click", ex.Message);
            }
        }



        /// <summary>
        /// Reapplies HistoryFilter with the box's current text. The filter is only re-evaluated on
        /// an explicit refresh like this one.
        /// </summary>
        private void searchButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                CollectionViewSource.GetDefaultView(HistoryListView.ItemsSource).Refresh();
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "searchButton_Click", ex.Message);
            }

        }

        /// <summary>
        /// Collapses the first column of the home page's root Grid to width 0 and swaps which
        /// toggle button is visible. The show handler below restores the column to 130.
        /// </summary>
        private void LoadAllsnapshophide_Click(object sender, RoutedEventArgs e)
        {
            Home mywindow = System.Windows.Application.Current.MainWindow as Home;
            ((Grid)mywindow.HomePage.Content).ColumnDefinitions[0].Width = new GridLength(0);
            LoadAllsnapshophide.Visibility = System.Windows.Visibility.Collapsed;
            LoadAllsnapshopshow.Visibility = System.Windows.Visibility.Visible;
        }

        /// <summary>
        /// Restores the first column of the home page's root Grid to 130 and swaps the toggle
        /// buttons back.
        /// </summary>
        private void LoadAllsnapshopshow_Click(object sender, RoutedEventArgs e)
        {
            Home mywindow = System.Windows.Application.Current.MainWindow as Home;
            ((Grid)mywindow.HomePage.Content).ColumnDefinitions[0].Width = new GridLength(130);
            LoadAllsnapshophide.Visibility = System.Windows.Visibility.Visible;
            LoadAllsnapshopshow.Visibility = System.Windows.Visibility.Collapsed;
        }

        /// <summary>
        /// The run comes from the clicked TextBlock's templated ContentPresenter, not from the
        /// ListView selection, so the row that was clicked opens even if it is not selected.
        /// </summary>
        private void TextBlock_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                TextBlock textBlockSender = sender as TextBlock;
                ContentPresenter contentPresenter = textBlockSender.TemplatedParent as ContentPresenter;
                CompareHistoryCollectionModel selectedItMs = contentPresenter.Content as CompareHistoryCollectionModel;
                _liveCompare.viewResult = new CompareViewResult(_liveCompare, selectedItMs.TaskName, selectedItMs.TaskType, selectedItMs.JobId);
                CompareViewResult(selectedItMs.TaskName, selectedItMs.JobId, selectedItMs.TaskType);
                _liveCompare.PageFrame.Navigate(_liveCompare.viewResult);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "TextBlock_PreviewMouseDown", ex.Message);
            }
        }
        /// <summary>
        /// Finds the row's model the same way and opens its ViewReport file with the shell's
        /// default program, only when that file exists.
        /// </summary>
        private void ViewReportExport_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                TextBlock textBlockSender = sender as TextBlock;
                ContentPresenter contentPresenter = textBlockSender.TemplatedParent as ContentPresenter;
                CompareHistoryCollectionModel selectedItMs = contentPresenter.Content as CompareHistoryCollectionModel;
                if (File.Exists(selectedItMs.ViewReport))
                {
                    System.Diagnostics.ProcessStartInfo psi =
                        new System.Diagnostics.ProcessStartInfo(selectedItMs.ViewReport);
                    System.Diagnostics.Process.Start(psi);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareHistoryPage", "ViewReportExport_PreviewMouseDown", ex.Message);
            }
        }
    }
}
