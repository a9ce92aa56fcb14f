/*
 * A WPF page that lists past runs of one report type from the task history table and lets the user
 * open, filter, inspect or delete them. When the page loads it builds a DataTable filter from the
 * report type, and LoadAllSnapshot reads, sorts and filters the history rows on a background task.
 * It keeps only runs whose saved settings point at the site collection of the current connection.
 * The grid is bound to the resulting list and filtered in place by the search box through
 * HistoryFilter. Opening a run navigates the main window's frame to a ViewReport for that job,
 * while removing runs deletes their history folders and reloads the list.
 */
using System;
using System.Windows;
using Pelvera.SPInsight.Core;
using System.Windows.Controls;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Windows.Documents;
using System.IO;
using Pelvera.Windows.Application.Logging;
using System.DirectoryServices;
using System.Data;
using System.Linq;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Models;
using Pelvera.SPInsight.UserControls;
using System.Windows.Data;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Diagnostics;
using Pelvera.SPInsight.Utilities;
using System.Windows.Interop;
using ListType = Pelvera.SPInsight.Core.Models.ListType;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ReportHistoryPage.xaml
    /// </summary>
    public partial class ReportHistoryPage : Page
    {
        /// <summary>
        /// Main window of the application, taken from Application.Current.MainWindow in the Loaded
        /// handler; navigation, breadcrumbs and dialog ownership all need it, so they only work
        /// after the page has loaded.
        /// </summary>
        internal Home parentWindow;
        /// <summary>
        /// Most recently opened report page, replaced each time a history entry is opened.
        /// </summary>
        internal ViewReport viewResults;
        /// <summary>
        /// DataTable.Select filter expression chosen by report type in the Loaded handler; while it
        /// stays empty, Select returns every history row.
        /// </summary>
        internal string whereClause = "";
        internal ConnectAgent conAgent;
        internal TaskSettings taskSettings;
        internal bool isLoaded;
        /// <summary>
        /// Interop helper for the last confirmation dialog, used to give that dialog the main
        /// window as its owner.
        /// </summary>
        internal WindowInteropHelper hwnd1;
        /// <summary>
        /// Report type fixed at construction; it decides which task type code the history is
        /// filtered on and is passed on to ViewReport.
        /// </summary>
        internal ReportType m_reportType;

        /// <summary>
        /// Only stores its arguments; loading waits for the Loaded event, because the filter and
        /// the parent window are set there.
        /// </summary>
        public ReportHistoryPage(ReportType reportType, ConnectAgent connectAgent, TaskSettings taskSettings)
        {
            this.InitializeComponent();
            this.taskSettings = taskSettings;
            conAgent = connectAgent;
            m_reportType = reportType;
        }

        public void LoadAllSnapshot()
        {
            // The whole load runs off the UI thread, and each step that touches controls is
            // marshalled back through the dispatcher.
            Task.Run(async () =>
            {
                await Dispatcher.BeginInvoke((Action)(() =>
                {
                    // The grid is hidden and a fresh Loading control replaces whatever the wait
                    // panel held before.
                    taskProcessing.Visibility = Visibility.Collapsed;
                    waitPanel.Visibility = Visibility.Visible;
                    Loading waitControl = new Loading();
                    waitPanel.Children.Clear();
                    waitPanel.Children.Insert(0, waitControl);
                }));

                List<SnapShotViewModel> snapShotList = new List<SnapShotViewModel>();


                TaskManagerBase tm = new TaskManagerBase();

                DataTable taskHistoryTable = tm.TaskHistoryTable;
                // Sorting the DefaultView and copying it with ToTable yields a new table whose
                // rows are in StartTime order, newest first.
                taskHistoryTable.DefaultView.Sort = "StartTime desc";
                taskHistoryTable = taskHistoryTable.DefaultView.ToTable();

                try
                {
                    // CopyToDataTable throws when Select matches no rows, so a report type with no
                    // runs ends up in the catch below with an empty table rather than failing the
                    // load.
                    taskHistoryTable = taskHistoryTable.Select(whereClause).CopyToDataTable<DataRow>();
                }
                catch (Exception ex1)
                {
                    // Clearing the rows leaves an empty, sorted table, so the page still shows an
                    // empty list and the wait panel is removed.
                    taskHistoryTable.Rows.Clear();
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportHistoryPage", "LoadAllSnapshots", ex1.Message);
                }

                if (taskHistoryTable != null)
                {
                    foreach (DataRow row in taskHistoryTable.Rows)
                    {
                        string taskName = row["TaskName"].ToString();
                        string _taskType = row["TaskType"].ToString();
                        DateTime startTime = Convert.ToDateTime(row["StartTime"].ToString());
                        DateTime endTime = Convert.ToDateTime(row["EndTime"].ToString());
                        // Elapsed time is end minus start; for example, a start of 10:00:00 and an
                        // end of 10:02:30 give 00:02:30.
                        TimeSpan elapsedTime = endTime.Subtract(startTime);
                        string status = row["Remarks"].ToString();
                        string siteDomainUsername = row["SourceDomainUserName"].ToString();
                        string folderPath = row["ActivityLogPath"].ToString();
                        string jobId = row["JobId"].ToString();

                        // Each run keeps its settings in a Details.xml file under a "settings"
                        // subfolder of its own folder inside the task history folder.
                        string detailsPath = TaskManagerBase.TaskHistoryFolderPath + "\\" + folderPath + "\\settings" + "\\" + "Details.xml";

                        string _elapasedTime = elapsedTime.ToString();

                        TaskSettings details = XmlSerializationManager<Pelvera.SPInsight.Core.Models.TaskSettings>.Deserialize(detailsPath);
                        try
                        {
                            // A run is listed only if the current connection URL begins with the
                            // run's site collection URL, which hides runs made against other site
                            // collections.
                            if (details != null && conAgent.clientContext.Url.StartsWith(details.SourceSite.SiteCollectionURL))
                            {
                                SnapShotViewModel _snapShotInfo = new SnapShotViewModel();
                                // Scope is cast to the SharepointObject enum so that its name can
                                // be shown in the grid.
                                SharepointObject sp = (SharepointObject)details.SourceSite.Scope;
                                _snapShotInfo.TaskName = taskName;
                                _snapShotInfo.TaskType = _taskType;
                                _snapShotInfo.StartTime = startTime.ToString();
                                _snapShotInfo.EndTime = endTime.ToString();
                                _snapShotInfo.SharePointObject = sp.ToString();
                                _snapShotInfo.ElapsedTime = _elapasedTime;
                                _snapShotInfo.URL = details.SourceSite.URL;

										// Scope 2 keeps the scope name; otherwise a list type of
										// Folders or List replaces it with that list type's name,
										// and any other list type keeps the scope name.
										if (details.SourceSite.Scope == 2)
										{
											_snapShotInfo.SharePointObject = sp.ToString();
										}
										else
										{
											if (details.SourceSite.ListType == ListType.Folders)
											{
												_snapShotInfo.SharePointObject = ListType.Folders.ToString();
											}
											else
											{
												if (details.SourceSite.ListType == ListType.List)
												{
													_snapShotInfo.SharePointObject = ListType.List.ToString();
												}
												else
												{
													_snapShotInfo.SharePointObject = sp.ToString();

												}

											}
										}
										_snapShotInfo.JobId = jobId;
                                _snapShotInfo.Status = status;
                                // Tag holds the full path of the run's history folder; both
                                // opening the log folder and removal rely on it.
                                _snapShotInfo.Tag = System.IO.Path.Combine(TaskManagerBase.TaskHistoryFolderPath, folderPath);
                                _snapShotInfo.Image = "/Images/takesnapshot.png"; // Snapshot icon.
                                snapShotList.Add(_snapShotInfo);
                            }
                        }
                        finally
                        {
                            // The deserialized settings are disposed whether or not the row was
                            // kept.
                            if (details != null)
                                ((IDisposable)details).Dispose();
                        }
                    }

                    await Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        // The list is assigned on the UI thread only after every row has been
                        // processed.
                        TaskActivitiesListView.ItemsSource = snapShotList;
                        TaskActivitiesListView.Items.Refresh();

                        CollectionView view = (CollectionView)CollectionViewSource.GetDefaultView(TaskActivitiesListView.ItemsSource);
                        // Attaching HistoryFilter to the default view makes the search box text
                        // apply to this new list as well.
                        view.Filter = HistoryFilter;
                    }));

                    await Dispatcher.BeginInvoke((Action)(() =>
                    {
                        taskProcessing.Visibility = Visibility.Visible;
                        waitPanel.Visibility = Visibility.Collapsed;
                    }));
                }
            });
        }
        private bool HistoryFilter(object item)
        {
            try
            {
                // With an empty search box every entry passes the filter.
                if (String.IsNullOrEmpty(theField.Text))
                {
                    return true;
                }
                else
                {
                    // Matching is a case-sensitive substring test on the task name or the URL; if
                    // either value is null the exception is logged and that entry is hidden.
                    return (((item as SnapShotViewModel).TaskName.Contains(theField.Text)) || ((item as SnapShotViewModel).URL.Contains(theField.Text)));
                }
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportHistotyPage", "HistoryFilter", ex.Message); return false; }
        }
        private void HistoryNavigating(string TaskName, int jobID)
        {

            // The navigation work is done on the dispatcher, so every control access inside it
            // runs on the UI thread.
            Task.Run(async () =>
            {
                string taskName = TaskName;

                await Dispatcher.BeginInvoke((Action)(() =>
                {
                    try
                    {
                        UpdateBreadCrumbSelected(taskName);
                        // Report properties are built from the task name and the current
                        // connection's URL and flags.
                        ReportProperties _rp = new ReportProperties(TaskName, conAgent._url, conAgent.userInCacheActivated, conAgent.is14Rel);
                        parentWindow.headerPanel.taskName.Text = TaskName;
                        // The report info area of the header is collapsed before the report page
                        // is shown.
                        parentWindow.headerPanel.viewReportInfo.Visibility = Visibility.Collapsed;

                        // The job id picks which run's results the report page displays.
                        viewResults = new ViewReport(_rp, taskSettings, m_reportType, jobID);
                        parentWindow.headerPanel.AppFrame.Navigate(viewResults);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportHistoryPage", "HistoryNavigating", ex.Message);
                    }
                }));
            });
        }
        private void UpdateBreadCrumbSelected(string Title)
        {
            //To Set the Visiblity of the currnet item to Visible
            BreadcrumbModel _last = parentWindow.breadCrumbList.Last();
            _last.Tag = "Visible";

            BreadcrumbModel newItem = new BreadcrumbModel()
            {
                Title = Title,
                Tag = "Collapsed"
            };
            // Titles are compared exactly, so reopening a report with the same name keeps one
            // breadcrumb and does not add a duplicate.
            BreadcrumbModel existingItem = parentWindow.breadCrumbList.Where(m => m.Title == Title).FirstOrDefault();

            //Istead of adding a select item we ad new item with the required name of the report
            if (existingItem == null)
            {
                parentWindow.breadCrumbList.Add(newItem);
            }
        }
        private void TaskActivitiesListView_DoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                SnapShotViewModel selectedItem = (TaskActivitiesListView.SelectedItem as SnapShotViewModel);
                if (selectedItem != null)
                {
                    // JobId is stored as text; a value that does not parse as an integer throws,
                    // and the exception is logged below.
                    HistoryNavigating(selectedItem.TaskName, Convert.ToInt32(selectedItem.JobId));
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportHistoryPage", "HistoryListViewItem_DoubleClick", ex.Message);
            }

        }
        public MessageBoxResult CloseAction(string message)
        {
            MessageBoxResult result = MessageBoxResult.None;
            var confirmClose = new ConfirmClose();
            confirmClose.tbkMessage.Text = message;
            hwnd1 = new WindowInteropHelper(confirmClose);
            // Owning the dialog by the main window's handle ties the modal dialog to that window.
            hwnd1.Owner = new WindowInteropHelper(parentWindow).Handle;
            confirmClose.ShowDialog();
            // Result is read after ShowDialog returns, so it is whatever the dialog set before
            // closing, and None if nothing was set.
            result = confirmClose.Result;
            return result;
        }

        private void viewResult_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                SnapShotViewModel selectedItem = (TaskActivitiesListView.SelectedItem as SnapShotViewModel);

                if (selectedItem != null)
                {
                    // Same path as a double-click on a row: the selected run is opened by task
                    // name and numeric job id.
                    HistoryNavigating(selectedItem.TaskName, Convert.ToInt32(selectedItem.JobId));
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportHistoryPage", "viewResult_Click", ex.Message);
            }
        }

        private void btnRefresh_Click(object sender, RoutedEventArgs e)
        {
            // Reloads from the history table with the current filter, picking up runs added or
            // deleted since the last load.
            LoadAllSnapshot();
        }
        private void btnOpenLog_Click(object sender, RoutedEventArgs e)
        {
            LoadTaskActivityFolder();
        }

        public void LoadTaskActivityFolder()
        {
            SnapShotViewModel selectedItem = null;
            selectedItem = (TaskActivitiesListView.SelectedItem as SnapShotViewModel);

            if (selectedItem != null)
            {
                String activityTag = selectedItem.Tag;
                // The history folder path is passed straight to Process.Start, which opens that
                // folder for the user.
                System.Diagnostics.Process.Start(activityTag);
            }

        }

        public void RemoveTaskInsances()
        {
            try
            {

                MessageBoxResult UserResult = CloseAction("Are you sure that you want to remove task instance?");
                // Only Yes goes on to delete; a dialog closed without a choice (None) deletes nothing.
                if (UserResult == MessageBoxResult.Yes)
                {
                    // After confirmation, deletion runs off the UI thread, so the dialog is shown
                    // and answered before any folder is touched.
                    Task.Run(async () =>
                    {
                        await Dispatcher.BeginInvoke((Action)(() =>
                        {
                            taskProcessing.Visibility = Visibility.Collapsed;
                            waitPanel.Visibility = Visibility.Visible;
                            Loading waitControl = new Loading();
                            waitPanel.Children.Clear();
                            waitPanel.Children.Insert(0, waitControl);
                        }));

                        int ItemsCount = 0;
                        await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                        {
                            // The number of selected rows can only be read on the UI thread, so it
                            // is fetched there and awaited before the loop.
                            ItemsCount = TaskActivitiesListView.SelectedItems.Count;
                        }));

                        if (ItemsCount > 0)
                        {
                            for (int i = 0; i < ItemsCount; i++)
                            {
                                try
                                {
                                    string activityTag = "";
                                    await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                                    {
                                        // Each selected row's folder path is read on the UI thread
                                        // by index, and the delete call below then runs on the
                                        // background task.
                                        SnapShotViewModel selectedItem = (TaskActivitiesListView.SelectedItems[i] as SnapShotViewModel);
                                        activityTag = selectedItem.Tag;
                                    }));
                                    TaskManagerBase.DeleteTaskHistoryFolder(activityTag,true);
                                }
                                catch (Exception) { }
                            }

                            // The list is reloaded only when at least one row was selected; this
                            // reload shows and hides the wait panel on its own.
                            LoadAllSnapshot();
                        }
                        // The grid is shown again whether or not anything was deleted.
                        await Dispatcher.BeginInvoke((Action)(() =>
                        {
                            taskProcessing.Visibility = Visibility.Visible;
                            waitPanel.Visibility = Visibility.Collapsed;
                        }));
                    });
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportHistoryPage", "RemoveTasktInsances", ex.Message);
            }
        }

        private void btnRemove_Click(object sender, RoutedEventArgs e)
        {
            RemoveTaskInsances();
        }

        private void closeButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Clearing the text makes HistoryFilter pass every entry, and the refresh then
                // shows the whole list again.
                theField.Clear();
                CollectionViewSource.GetDefaultView(TaskActivitiesListView.ItemsSource).Refresh();
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryPage", "closeButton_Click", ex.Message); }
        }

        private void searchButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Refreshing the view re-runs HistoryFilter on every entry with the current search
                // text.
                CollectionViewSource.GetDefaultView(TaskActivitiesListView.ItemsSource).Refresh();
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportHistoryPage", "searchButton_Click", ex.Message); }
        }

        private void TheField_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Enter applies the search text; Escape clears it and restores the full list.
                if (e.Key == Key.Enter)
                {
                    CollectionViewSource.GetDefaultView(TaskActivitiesListView.ItemsSource).Refresh();
                }
                else if (e.Key == Key.Escape)
                {
                    theField.Clear();
                    CollectionViewSource.GetDefaultView(TaskActivitiesListView.ItemsSource).Refresh();
                }
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportHistoryPage", "TheField_KeyDown", ex.Message); }
        }

        private void TheField_SelectionChanged(object sender, RoutedEventArgs e)
        {
            try
            {
                // The clear button is shown only while the search box holds at least one
                // character.
                if (theField.Text.Length >= 1)
                {
                    closeButton.Visibility = Visibility.Visible;
                }
                else
                {
                    closeButton.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex) { ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportHistoryPage", "TheField_SelectionChanged", ex.Message); }
        }

        private void ReportHistoryPage_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // The parent window is captured here rather than in the constructor, and
                // navigation, breadcrumbs and dialogs use it from then on.
                parentWindow = Application.Current.MainWindow as Home;
                // Each supported report type maps to one task type code in the history table; any
                // other type leaves whereClause unchanged, which is empty on first load and so
                // lists all runs.
                if (m_reportType == ReportType.List_all_properties)
                {
                    whereClause = "TaskType='T101'";
                }
                else if (m_reportType == ReportType.TEST_REPORT)
                {
                    whereClause = "TaskType='T111'";
                }
                else if (m_reportType == ReportType.User_Profile_Properties)
                {
                    whereClause = "TaskType='T110'";
                }
                else if (m_reportType == ReportType.Broken_Links)
                {
                    whereClause = "TaskType='T108'";
                }
                else if (m_reportType == ReportType.Library_Columns)
                {
                    whereClause = "TaskType='T109'";
                }
                else if (m_reportType == ReportType.List_all_items_Actual_properties)
                {
                    whereClause = "TaskType='T107'";
                }

                else if (m_reportType == ReportType.Page_Layouts)
                {
                    whereClause = "TaskType='T106'";

                }

                // Loading starts only once the filter for this report type has been set.
                LoadAllSnapshot();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportHistoryPage", "PageLoad", ex.Message);
            }


        }
    }
}
