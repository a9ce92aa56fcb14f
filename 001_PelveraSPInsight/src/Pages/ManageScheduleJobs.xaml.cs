/*
 * Lists the scheduled report jobs that belong to the current connection and shows the run history
 * of the selected job. LoadScheduledJobs scans the task folders on a background task, asks a COM
 * job scheduler for each job's triggers and run times, and binds the rows to ScheduledListView
 * through the dispatcher. Selecting a row, whether by code, mouse or keys, calls
 * LoadHistoryDetails. That method fills the view model's history collection under its syncRoot.
 * The shared historyLoadGeneration counter lets only the most recent history load write its rows.
 * Edit, delete, search and open-result handlers act on the selected row and navigate the main
 * window's report frames.
 */
using Microsoft.Win32;
using System;
using System.Data;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using System.Collections.Generic;
using Pelvera.SPInsight.Utilities;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.UserControls;
using System.ServiceModel;
using Pelvera.SPInsight.ViewModel;
using Pelvera.Windows.Application.Schedule;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Pages
{
    using Models = Pelvera.SPInsight.Core.Models;
    /// <summary>
    /// Interaction logic for ManageScheduleJobs.xaml
    /// </summary>
    public partial class ManageScheduleJobs : Page
    {
        /// <summary>
        /// Row model for ScheduledListView; every field is a string. Tag holds the full path of the
        /// job's ScheduleDetails.XML, which delete_Click removes along with the schedule.
        /// ReportName is the text shown to the user and is also what the handlers compare against
        /// the "No scheduled reports found" placeholder.
        /// </summary>
        class ScheduleTask
        {
            public string TaskName { get; set; }
            public string TaskType { get; set; }
            public string Status { get; set; }
            public string URL { get; set; }
            public string LastRunTime { get; set; }
            public string NextRunTime { get; set; }
            public string LastRunResult { get; set; }
            public string IsSelected { get; set; }
            public string Tag { get; set; }
            public string Image { get; set; }
            public string Author { get; set; }
            public string Triggers { get; set; }
            public string ReportName { get; set; }
        }

        /// <summary>
        /// Connection supplied by the caller. Its clientContext URL and domainUserName decide which
        /// jobs and history rows belong to this user and site.
        /// </summary>
        internal ConnectAgent connectAgent;
        /// <summary>
        /// Incremented on the UI thread by each LoadHistoryDetails call and captured by that call's
        /// background task. A task writes to the history collection only while its captured value
        /// still equals this field, so an older, slower load cannot overwrite a newer one. Declared
        /// volatile so background threads read the latest increment.
        /// </summary>
        private volatile int historyLoadGeneration;

        /// <summary>
        /// Loading is deferred to the Loaded event so the named controls exist and the page is in
        /// the visual tree before the background load touches them.
        /// </summary>
        public ManageScheduleJobs(ConnectAgent agent)
        {
            InitializeComponent();
            connectAgent = agent;
            Loaded += ManageScheduleJobs_Loaded;
        }        

        /// <summary>
        /// Runs the first load once the page is shown.
        /// </summary>
        public void ManageScheduleJobs_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                LoadScheduledJobs();
                // Unsubscribes after the first successful start so later Loaded events, for
                // example when the page is navigated back to, do not reload automatically;
                // Refresh_Click and Button_Click_4 reload on demand. The handler stays attached if
                // LoadScheduledJobs throws before this line.
                Loaded -= ManageScheduleJobs_Loaded;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "ManageScheduleJobs_Loaded", ex.Message);
            }
        }

        /// <summary>
        /// Does the folder scan and the COM calls on a thread-pool thread, so every control access
        /// is marshalled through Dispatcher.BeginInvoke. Awaiting each dispatcher operation makes
        /// the UI steps run in order: loader shown, rows bound, loader hidden, then history loaded
        /// for the selected row.
        /// </summary>
        private void LoadScheduledJobs()
        {
            Task.Run(async () =>
            {
                try
                {
                    // Built only on the background thread and handed to the UI as the ItemsSource
                    // once the scan ends; it is not touched again afterwards.
                    var taskList = new List<ScheduleTask>();

                    // Hides the list and the empty message and shows the loader before the scan
                    // begins.
                    await Dispatcher.BeginInvoke(new Action(() =>
                    {
                        ScheduledListView.Visibility = Visibility.Collapsed;
                        ScheduledLoaderImage.Visibility = Visibility.Visible;
                        EmptyDetailProperties.Visibility = Visibility.Collapsed;
                    }));


                    // Stays null; it is passed as is to GetSchedules below.
                    object ScheduleHandle = null;
                    dynamic obj = null;
                    dynamic job = null;
                    // When the tasks folder is missing, the else branch binds the empty list and
                    // shows the empty message.
                    if (Directory.Exists(TaskManagerBase.TasksFolderPath))
                    {
                        // Each subfolder is one task, and the folder name is the task name.
                        string[] taskNames = Directory.GetDirectories(TaskManagerBase.TasksFolderPath);

                        foreach (string tasknamePath in taskNames)
                        {
                            // Takes the text after the last backslash, so a folder path ending in
                            // "\Tasks\WeeklyAudit" gives "WeeklyAudit".
                            string taskName = tasknamePath.Substring(tasknamePath.LastIndexOf(@"\") + 1);
                            // Per-task try: a failing folder is logged and skipped, and the scan
                            // goes on with the next one.
                            try
                            {
                                // The settings object is disposed at the end of each iteration,
                                // whether or not the job is listed.
                                using (Models.TaskSettings tasks = Models.TaskSettings.CreateInstance(taskName, ""))
                                {
                                    string strSchedulePath = TaskManagerBase.TasksFolderPath + @"\" + taskName + @"\ScheduleDetails.XML";
                                    // Folders without a ScheduleDetails.XML are not scheduled jobs
                                    // and are skipped.
                                    if (File.Exists(strSchedulePath))
                                    {
                                        // Creates a scheduler COM object from its ProgID for each
                                        // job and binds it to the shared scheduler handle before
                                        // asking for the job by name. The dynamic locals defer
                                        // member resolution to run time.
                                        Type type = Type.GetTypeFromProgID(TaskManagerBase.JobSchedulerProgID);
                                        obj = Activator.CreateInstance(type);
                                        obj.ScheduleHandle = TaskManagerBase.JobSchedulerHandle;
                                        job = obj.Job(taskName);
                                        string SharePointURL = "";
                                        if (connectAgent != null)
                                        {
                                            SharePointURL = connectAgent.clientContext.Url;
                                        }
                                        // Trailing slashes are trimmed on both sides so "site/a/"
                                        // and "site/a" compare equal. When there is no connection,
                                        // consoleUrl is empty and no task matches.
                                        string consoleUrl = SharePointURL.TrimEnd(new char[] { '/' });
                                        if (tasks != null)
                                        {
                                            // A job is listed only when its source site collection
                                            // is exactly the connected one and it was created by
                                            // the connected domain user.
                                            if (consoleUrl == tasks.SourceSite.SiteCollectionURL.TrimEnd(new char[] { '/' }) && tasks.ReportInfo.reportUserName == connectAgent.domainUserName)
                                            {
                                                TaskManagerBase tskManager = new TaskManagerBase();
                                                // The history reader gets the manager's history
                                                // table so ReadRemarks can look up the last run's
                                                // remarks for this task name and type.
                                                TaskHistoryBase taskHistory = new TaskHistoryBase(tasks.TaskName, tasks.TaskType);
                                                taskHistory.TaskHistoryTable = tskManager.TaskHistoryTable;
                                                ScheduleTask model = new ScheduleTask();
                                                model.TaskName = tasks.TaskName;
                                                model.ReportName = tasks.SourceTaskName;
                                                model.TaskType = tasks.TaskType;
                                                model.URL = tasks.ReportInfo.reportURL;
                                                string ReadRemarks = taskHistory.ReadRemarks(tasks.TaskName, tasks.TaskType);
                                                model.LastRunResult = ReadRemarks;


                                                // The first entry of the returned schedules becomes
                                                // the Triggers text; an empty result makes the
                                                // indexer throw, and that job is then logged and
                                                // skipped.
                                                var scheduleInfo = job.GetSchedules(ScheduleHandle);
                                                
                                                var nextRunTime = Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.GetNextRunTime(job);
                                                model.Triggers = scheduleInfo[0];
                                                model.NextRunTime = nextRunTime;
                                                var lastRunTime = Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.GetLastRunTime(job);
                                                model.LastRunTime = lastRunTime;
                                                model.Author = job.account;
                                                // Keeps the ScheduleDetails.XML path so delete_Click
                                                // can remove the file.
                                                model.Tag = strSchedulePath;
                                                taskList.Add(model);
                                            }
                                        }
                                    }
                                }
                            }
                            catch (Exception objEx)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "LoadScheduledJobs", objEx.Message);
                            }
                            finally
                            {
                                // Drops the COM object reference after each task, on success or
                                // failure.
                                obj = null;

                            }
                        }

                        // The control is bound to an empty list before taskList on every path.
                        var blankmodel = new List<ScheduleTask>();
                        if (taskList.Count > 0)
                        {
                            await Dispatcher.BeginInvoke(new Action(() =>
                            {
                                ScheduledListView.ItemsSource = blankmodel;
                                ScheduledListView.ItemsSource = taskList;
                                // The filter is attached to the default view of the new list, so
                                // the search box applies to these rows from now on.
                                System.Windows.Data.CollectionView viewSource = (CollectionView)CollectionViewSource.GetDefaultView(ScheduledListView.ItemsSource);
                                viewSource.Filter = ScheduleFilter;
                                // Selecting the first row raises SelectionChanged, which starts a
                                // history load; the dispatcher step at the end starts another, and
                                // the generation counter leaves only the later one in effect.
                                ScheduledListView.SelectedIndex = 0;
                            }));
                        }
                        else
                        {
                            await Dispatcher.BeginInvoke(new Action(() =>
                            {
                                ScheduledListView.ItemsSource = blankmodel;
                                ScheduledListView.ItemsSource = taskList;
                            }));
                        }
                        await Dispatcher.BeginInvoke(new Action(() =>
                        {
                            ScheduledListView.Visibility = Visibility.Visible;
                            ScheduledLoaderImage.Visibility = Visibility.Collapsed;

                            // With no rows the list stays visible but empty, and the empty-details
                            // message is shown in its place.
                            if (taskList.Count == 0)
                            {
                                ScheduledListView.ItemsSource = blankmodel;
                                ScheduledListView.ItemsSource = taskList;
                                EmptyDetailProperties.Visibility = Visibility.Visible;
                            }
                        }));
                    }
                    else
                    {
                        await Dispatcher.BeginInvoke(new Action(() =>
                        {
                            ScheduledListView.ItemsSource = taskList;
                            ScheduledListView.Items.Refresh();
                            EmptyDetailProperties.Visibility = Visibility.Visible;
                        }));

                    }

                    // Runs after the rows are bound, so SelectedItem reflects the selection made
                    // above. When nothing is selected, the history pane is cleared so it does not
                    // keep another job's runs.
                    await Dispatcher.BeginInvoke(new Action(() =>
                    {
                        ScheduleTask taskDetails = ScheduledListView.SelectedItem as ScheduleTask;
                        if (taskDetails != null)
                            LoadHistoryDetails(taskDetails.TaskName);
                        else
                        {
                            ScheduleHistoryViewModel historyViewModel = this.DataContext as ScheduleHistoryViewModel;
                            historyViewModel.HistoryCollectionModel.Clear();
                        }
                    }));
                    

                }
                catch (Exception ex)
                {
                    // Errors outside the per-task loop, including the dispatcher steps, are logged
                    // here. Task.Run's task is not observed by the caller.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "LoadScheduledJobs", ex.Message);
                }
            });            
        }
        /// <summary>
        /// Binds a single placeholder row whose ReportName is "No scheduled reports found" and
        /// hides the loader. The double-click and link handlers check that text and do nothing for
        /// this row.
        /// </summary>
        public async Task CheckRecordsCount()
        {
            try
            {
                List<ScheduleTask> Tempmodel = new List<ScheduleTask>();
                ScheduleTask model = new ScheduleTask();
                model.ReportName = "No scheduled reports found";
                Tempmodel.Add(model);
                await Dispatcher.BeginInvoke(new Action(() =>
                {
                    ScheduledListView.ItemsSource = Tempmodel;
                    ScheduledListView.Visibility = Visibility.Visible;
                    ScheduledLoaderImage.Visibility = Visibility.Collapsed;
                    ScheduledListView.SelectedIndex = 0;
                }));
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "CheckRecordsCount", ex.Message);
            }
        }
        /// <summary>
        /// Opens the editor for the selected row; a null selection is passed on and ignored by
        /// EditScheduleTask.
        /// </summary>
        private void editSchedule_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ScheduleTask taskDetails = ScheduledListView.SelectedItem as ScheduleTask;
                EditScheduleTask(taskDetails);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "editSchedule_Click", ex.Message);
            }
        }

        /// <summary>
        /// Navigates the main window to the report page that owns the job and asks that page to
        /// open the job's schedule. The current connection's site URL, user id and domain user are
        /// copied into the breadcrumb frame first. The site menu is then switched to index 2 and
        /// the tasks page is shown. The task type picks the report page: T106 audit, T107 security,
        /// T108 usage, T109 policy, T110 configuration and T111 migration planning. A missing page
        /// is created and its Controlmenu entry selected before navigation.
        /// </summary>
        private void EditScheduleTask(ScheduleTask taskDetails)
        {
            try
            {
                // Skips a null selection and a row whose TaskName is the placeholder text.
                if (taskDetails != null && taskDetails.TaskName != "No scheduled reports found")
                {
                    var HomeWindow = Application.Current.MainWindow as Home;
                    if (HomeWindow.homeviewmodel.breadCrumbFrame != null)
                    {
                        HomeWindow.homeviewmodel.breadCrumbFrame.SourceSite.URL = HomeWindow.homeviewmodel.connectAgent.txtSiteUrl.Text;
                        HomeWindow.homeviewmodel.breadCrumbFrame.SourceSite.UserId = HomeWindow.homeviewmodel.connectAgent.userId.ToString();
                        HomeWindow.homeviewmodel.breadCrumbFrame.SourceSite.DomainUserName = HomeWindow.homeviewmodel.connectAgent.domainUserName;
                    }
                    HomeWindow.homeviewmodel.SiteMenu.SelectedIndex = 2;
                    // Without a tasks page nothing is navigated, although the site menu index has
                    // already changed.
                    if (HomeWindow.homeviewmodel.tasks != null)
                    {
                        HomeWindow.homeviewmodel.reportNav.NavigationService.Navigate(HomeWindow.homeviewmodel.tasks);
                        if (taskDetails.TaskType == "T106")
                        {

                            // Pages are created lazily and then kept on the tasks page, so a
                            // second edit reuses the same instance.
                            if (HomeWindow.homeviewmodel.tasks.AuditReports == null)
                            {
                                HomeWindow.homeviewmodel.tasks.Controlmenu.SelectedIndex = 0;
                                HomeWindow.homeviewmodel.tasks.AuditReports = new AuditReports(HomeWindow.homeviewmodel.tasks, HomeWindow.homeviewmodel.tasks.connectAgent, HomeWindow.homeviewmodel.tasks.CheckRights);
                            }
                            if (HomeWindow.homeviewmodel.tasks.AuditReports != null)
                            {
                                HomeWindow.homeviewmodel.tasks.navReports.NavigationService.Navigate(HomeWindow.homeviewmodel.tasks.AuditReports);
                                HomeWindow.homeviewmodel.tasks.AuditReports.SelectScheduleTask(taskDetails.ReportName, true, taskDetails.TaskName);
                            }
                        }
                        else if (taskDetails.TaskType == "T107")
                        {
                            if (HomeWindow.homeviewmodel.tasks.SecurityReports == null)
                            {
                                HomeWindow.homeviewmodel.tasks.Controlmenu.SelectedIndex = 1;
                                HomeWindow.homeviewmodel.tasks.SecurityReports = new SecurityReports(HomeWindow.homeviewmodel.tasks, HomeWindow.homeviewmodel.tasks.connectAgent, HomeWindow.homeviewmodel.tasks.CheckRights);
                            }
                            if (HomeWindow.homeviewmodel.tasks.SecurityReports != null)
                            {
                                HomeWindow.homeviewmodel.tasks.navReports.NavigationService.Navigate(HomeWindow.homeviewmodel.tasks.SecurityReports);
                                HomeWindow.homeviewmodel.tasks.SecurityReports.SelectScheduleTask(taskDetails.ReportName, true, taskDetails.TaskName);
                            }
                        }
                        else if (taskDetails.TaskType == "T108")
                        {
                            if (HomeWindow.homeviewmodel.tasks.UsageReports == null)
                            {
                                HomeWindow.homeviewmodel.tasks.Controlmenu.SelectedIndex = 3;
                                HomeWindow.homeviewmodel.tasks.UsageReports = new UsageReports(HomeWindow.homeviewmodel.tasks, HomeWindow.homeviewmodel.tasks.connectAgent, HomeWindow.homeviewmodel.tasks.CheckRights);
                            }
                            if (HomeWindow.homeviewmodel.tasks.UsageReports != null)
                            {
                                HomeWindow.homeviewmodel.tasks.navReports.NavigationService.Navigate(HomeWindow.homeviewmodel.tasks.UsageReports);
                                // The usage page's SelectScheduleTask takes extra arguments,
                                // including a NavigationType, unlike the other report pages.
                                HomeWindow.homeviewmodel.tasks.UsageReports.SelectScheduleTask(taskDetails.ReportName, true,false, NavigationType.ScheduleTask, taskDetails.TaskName);
                            }
                        }
                        else if (taskDetails.TaskType == "T109")
                        {
                            if (HomeWindow.homeviewmodel.tasks.PolicyReports == null)
                            {
                                HomeWindow.homeviewmodel.tasks.Controlmenu.SelectedIndex = 2;
                                HomeWindow.homeviewmodel.tasks.PolicyReports = new PolicyReports(HomeWindow.homeviewmodel.tasks, HomeWindow.homeviewmodel.tasks.connectAgent, HomeWindow.homeviewmodel.tasks.CheckRights);
                            }
                            if (HomeWindow.homeviewmodel.tasks.PolicyReports != null)
                            {
                                HomeWindow.homeviewmodel.tasks.navReports.NavigationService.Navigate(HomeWindow.homeviewmodel.tasks.PolicyReports);
                                // The policy page's overload takes an extra false flag before the
                                // task name.
                                HomeWindow.homeviewmodel.tasks.PolicyReports.SelectScheduleTask(taskDetails.ReportName, true, false, taskDetails.TaskName);
                            }

                        }
                        else if (taskDetails.TaskType == "T110")
                        {
                            if (HomeWindow.homeviewmodel.tasks.ConfigurationReports == null)
                            {
                                HomeWindow.homeviewmodel.tasks.Controlmenu.SelectedIndex = 4;
                                HomeWindow.homeviewmodel.tasks.ConfigurationReports = new ConfigurationReports(HomeWindow.homeviewmodel.tasks, HomeWindow.homeviewmodel.tasks.connectAgent, HomeWindow.homeviewmodel.tasks.CheckRights);
                            }
                            if (HomeWindow.homeviewmodel.tasks.ConfigurationReports != null)
                            {
                                HomeWindow.homeviewmodel.tasks.navReports.NavigationService.Navigate(HomeWindow.homeviewmodel.tasks.ConfigurationReports);
                                HomeWindow.homeviewmodel.tasks.ConfigurationReports.SelectScheduleTask(taskDetails.ReportName, true, taskDetails.TaskName);
                            }
                        }
                        else if (taskDetails.TaskType == "T111")
                        {
                            if (HomeWindow.homeviewmodel.tasks.MigrationPlanning == null)
                            {
                                HomeWindow.homeviewmodel.tasks.Controlmenu.SelectedIndex = 5;
                                HomeWindow.homeviewmodel.tasks.MigrationPlanning = new MigrationPlanning(HomeWindow.homeviewmodel.tasks, HomeWindow.homeviewmodel.tasks.connectAgent, HomeWindow.homeviewmodel.tasks.CheckRights);
                            }
                            if (HomeWindow.homeviewmodel.tasks.MigrationPlanning != null)
                            {
                                HomeWindow.homeviewmodel.tasks.navReports.NavigationService.Navigate(HomeWindow.homeviewmodel.tasks.MigrationPlanning);
                                // Task types other than T106 to T111 only reach the tasks page,
                                // with no report page selected.
                                HomeWindow.homeviewmodel.tasks.MigrationPlanning.SelectScheduleTask(taskDetails.ReportName, true, taskDetails.TaskName);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Logged under the name "LoadScheduleSettings", not this method's name.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "LoadScheduleSettings", ex.Message);
            }
        }

        /// <summary>
        /// Confirms and then removes the selected scheduled jobs.
        /// </summary>
        private void delete_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Copies the selected items into a new list so the deletion loop is not affected
                // by later changes to the list's selection or source.
                IList taskProperties = ScheduledListView.SelectedItems.Cast<object>().ToList();
                string msg = "";
                // With no selection there is nothing to confirm or delete.
                if (taskProperties.Count == 0)
                    return;
                if (taskProperties.Count > 1)
                {
                    msg = "Are you sure you want to remove the selected scheduled reports?";
                }
                else
                {
                    ScheduleTask selectedTask = ScheduledListView.SelectedItem as ScheduleTask;
                    // A single selection names the report in the prompt, for example "…remove the
                    // scheduled report 'Weekly audit' ?".
                    msg = "Are you sure you want to remove the scheduled report '" + selectedTask.ReportName + "' ?";
                }
                // Only an explicit Yes counts as confirmation; a dialog closed without a choice
                // (None) deletes nothing.
                if (CloseAction(msg) == System.Windows.MessageBoxResult.Yes)
                {
                    // Deletion runs off the UI thread and enumerates the copy of the selection
                    // taken above. The list is reloaded only after all deletes have been attempted.
                    Task.Run(async () =>
                    {
                        // Removes each job from the scheduler by task name, then deletes its
                        // ScheduleDetails.XML. A task folder without that file is skipped by the
                        // next scan, so the row disappears after the reload.
                        if (taskProperties != null && taskProperties.Count > 0)
                        {
                            foreach (var task in taskProperties)
                            {
                                ScheduleTask taskDetails = task as ScheduleTask;
                                ScheduleTaskSettings.DeleteTask(taskDetails.TaskName);
                                if (File.Exists(taskDetails.Tag))
                                    File.Delete(taskDetails.Tag);
                            }

                            // LoadScheduledJobs is started from the UI thread once every selected
                            // job has been processed.
                            await Dispatcher.BeginInvoke(new Action(() =>
                            {
                                LoadScheduledJobs();
                            }));
                        }
                    });
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "delete_Click", ex.Message);
            }
        }

        /// <summary>
        /// Shows the ConfirmClose dialog modally with the given message and returns the choice
        /// stored in its Result.
        /// </summary>
        public System.Windows.MessageBoxResult CloseAction(string message)
        {
            var window = Application.Current.MainWindow as Home;
            System.Windows.Interop.WindowInteropHelper helper = null;
            System.Windows.MessageBoxResult result = System.Windows.MessageBoxResult.None;
            ConfirmClose confirmClose = new ConfirmClose();
            confirmClose.jobAlertMsg.Text = message;
            // Setting the owner through the native handle of the main window keeps the dialog
            // above that window while it is open.
            helper = new System.Windows.Interop.WindowInteropHelper(confirmClose);
            helper.Owner = new System.Windows.Interop.WindowInteropHelper(window).Handle;
            confirmClose.ShowDialog();
            // Read after ShowDialog returns, so it holds the user's choice; the local starts as
            // None.
            result = confirmClose.Result;
            return result;
        }

        /// <summary>
        /// Clears the search text and refreshes the view so ScheduleFilter shows every row again.
        /// </summary>
        private void closeButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                tbxScheduleValue.Clear();
                System.Windows.Data.CollectionViewSource.GetDefaultView(ScheduledListView.ItemsSource).Refresh();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "closeButton_Click", ex.Message);
            }
        }
        /// <summary>
        /// Refreshes the default view so ScheduleFilter runs again with the current search text.
        /// </summary>
        private void searchButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                System.Windows.Data.CollectionViewSource.GetDefaultView(ScheduledListView.ItemsSource).Refresh();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "searchButton_Click", ex.Message);
            }
        }
        /// <summary>
        /// Filter for the scheduled list's default view. An empty search shows every row. Otherwise
        /// a row stays when its TaskName or URL contains the text, ignoring case; "aud" keeps a
        /// task named "WeeklyAudit".
        /// </summary>
        private bool ScheduleFilter(object item)
        {
            try
            {
                if (String.IsNullOrEmpty(tbxScheduleValue.Text))
                    return true;
                else
                    return ((item as ScheduleTask).TaskName.ToUpper().Contains(tbxScheduleValue.Text.ToUpper()) || (item as ScheduleTask).URL.ToUpper().Contains(tbxScheduleValue.Text.ToUpper()));
            }
            catch (Exception ex)
            {
                // A row that makes the test throw, such as one with a null TaskName or URL, is
                // logged and hidden.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "ScheduleFilter", ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Shows the clear button only while the search box has at least one character.
        /// </summary>
        private void TheField_SelectionChanged(object sender, RoutedEventArgs e)
        {
            try
            {
                if (tbxScheduleValue.Text.Length >= 1)
                {
                    closeButton.Visibility = Visibility.Visible;
                }
                else
                {
                    closeButton.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "TheField_SelectionChanged", ex.Message);
            }
        }

        /// <summary>
        /// Enter applies the current search text, and Escape clears it and shows all rows again.
        /// </summary>
        private void TheField_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    System.Windows.Data.CollectionViewSource.GetDefaultView(ScheduledListView.ItemsSource).Refresh();
                }
                else if (e.Key == Key.Escape)
                {
                    tbxScheduleValue.Clear();
                    System.Windows.Data.CollectionViewSource.GetDefaultView(ScheduledListView.ItemsSource).Refresh();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "TheField_KeyDown", ex.Message);
            }
        }

        private void ScheduleduserListViewItem_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
        }

        /// <summary>
        /// Opens the editor for the double-clicked row, except for the placeholder row.
        /// </summary>
        private void ScheduledListViewItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                ScheduleTask taskDetails = ScheduledListView.SelectedItem as ScheduleTask;
                if (taskDetails.ReportName == "No scheduled reports found")
                    return;
                EditScheduleTask(taskDetails);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "ScheduledListViewItem_MouseDoubleClick", ex.Message);
            }
        }

        /// <summary>
        /// Keeps the column widths in step with the list's width.
        /// </summary>
        private void ScheduledListView_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            SetlstSPContentViewColumnWidth();
        }

        /// <summary>
        /// Splits the width into sevenths for every column, so a 700-pixel list gives each column
        /// 100 pixels. A width of 0, before layout, leaves the columns unchanged.
        /// </summary>
        private void SetlstSPContentViewColumnWidth()
        {
            try
            {
                double ActualWidth = ScheduledListView.ActualWidth;
                if (ActualWidth > 0)
                {
                    for (int i = 0; i < (ScheduledListView.View as GridView).Columns.Count; i++)
                    {
                        (ScheduledListView.View as GridView).Columns[i].Width = ActualWidth / 7;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "SetlstSPContentViewColumnWidth", ex.Message);
            }
        }

        /// <summary>
        /// Link-style text inside a cell template: the TextBlock's TemplatedParent is the cell's
        /// ContentPresenter, whose Content is the row's ScheduleTask. This lets the clicked row be
        /// edited even if it is not selected.
        /// </summary>
        private void TextBlock_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                TextBlock text = sender as TextBlock;
                ContentPresenter pr = text.TemplatedParent as ContentPresenter;
                ScheduleTask taskDetails = pr.Content as ScheduleTask;
                if (taskDetails.ReportName == "No scheduled reports found")
                    return;
                EditScheduleTask(taskDetails);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "TextBlock_PreviewMouseDown", ex.Message);
            }
        }

        /// <summary>
        /// Reloads the scheduled jobs list on demand.
        /// </summary>
        private void Button_Click_4(object sender, RoutedEventArgs e)
        {
            LoadScheduledJobs();
        }

        /// <summary>
        /// Reloads the history for the selected job; with no selection nothing happens.
        /// </summary>
        private void viewResult_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ScheduleTask taskDetails = ScheduledListView.SelectedItem as ScheduleTask;
                if (taskDetails != null)
                    LoadHistoryDetails(taskDetails.TaskName);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "viewResult_Click", ex.Message);
            }
        }

        /// <summary>
        /// History filter: accepts an item when its TaskName or URL contains the search text,
        /// ignoring case. An empty search text is found at index 0 of any string, so every item
        /// passes.
        /// </summary>
        private void historyFilter(object sender, System.Windows.Data.FilterEventArgs e)
        {
            e.Accepted = ((e.Item as HistoryCollectionModel).TaskName.IndexOf(tbxScheduleValue.Text, StringComparison.OrdinalIgnoreCase) >= 0 || (e.Item as HistoryCollectionModel).URL.IndexOf(tbxScheduleValue.Text, StringComparison.OrdinalIgnoreCase) >= 0);
        }

        /// <summary>
        /// Rebuilds the view model's history collection for one task name on a background task. The
        /// view model and a new generation number are taken on the calling thread, which must be
        /// the UI thread because DataContext is read. The history table is sorted newest first and
        /// narrowed to the task. Only runs whose saved settings match the connected site and user
        /// are kept. The collection is replaced only if no newer load has started.
        /// </summary>
        public void LoadHistoryDetails(string selectedTaskName)
        {
            var Home = Application.Current.MainWindow;
            ScheduleHistoryViewModel historyViewModel = this.DataContext as ScheduleHistoryViewModel;
            int generation = ++historyLoadGeneration;
            Task.Run(async () =>
            {
                // A page without a ScheduleHistoryViewModel as its DataContext gets no history.
                if (historyViewModel == null)
                    return;
                // The clear, the adds and the placeholder are all done under syncRoot, and only by
                // the most recent load. The collection itself is owned by the view model.
                lock (historyViewModel.syncRoot)
                {
                    // Empties the pane right away, so the previous job's runs are not shown while
                    // this load reads the history table.
                    if (generation == historyLoadGeneration)
                        historyViewModel.HistoryCollectionModel.Clear();
                }
                try
                {
                    List<HistoryCollectionModel> loaded = new List<HistoryCollectionModel>();
                    TaskManagerBase task = new TaskManagerBase();
                    DataTable dt = task.TaskHistoryTable;
                    DataView view = dt.DefaultView;
                    // Sorting the DefaultView and copying it with ToTable gives a table whose rows
                    // are already in descending StartTime order, so the rows below are added
                    // newest first.
                    view.Sort = "StartTime desc";
                    dt = view.ToTable();
                    // A null or empty task name skips the row loop, leaving the list empty and
                    // showing only the placeholder below.
                    if (selectedTaskName != "" && selectedTaskName != null)
                    {
                        // The task name is placed in a DataTable filter expression with single
                        // quotes doubled, so "Q'3 audit" becomes TaskName='Q''3 audit' and still
                        // matches.
                        string query = string.Format("TaskName='{0}'", selectedTaskName.Replace("'", "''"));
                        DataRow[] rows = dt.Select(query);
                        // CopyToDataTable throws on an empty sequence, so no match yields an empty
                        // clone with the same columns.
                        dt = rows.Length > 0 ? rows.CopyToDataTable() : dt.Clone();
                        if (dt != null)
                        {
                            foreach (System.Data.DataRow row in dt.Rows)
                            {
                                string taskName = row["TaskName"].ToString();
                                string taskType = row["TaskType"].ToString();
                                // StartTime and EndTime are parsed from their string form with the
                                // current culture's rules.
                                DateTime StartTime = Convert.ToDateTime(row["StartTime"].ToString());
                                DateTime EndTime = Convert.ToDateTime(row["EndTime"].ToString());
                                // Elapsed time is EndTime minus StartTime; a run from 10:00:00 to
                                // 10:02:30 shows as "00:02:30".
                                TimeSpan ActualTime = EndTime.Subtract(StartTime);
                                // The Remarks column is shown as the run's status.
                                string UserName = row["Remarks"].ToString();
                                string Domain = row["SourceDomainUserName"].ToString();
                                string ActivityLogPath = row["ActivityLogPath"].ToString();
                                string jobId = row["JobId"].ToString();

                                // Each run keeps its own copy of the task settings under
                                // settings\Details.xml in its activity log folder.
                                string filepath = TaskManagerBase.TaskHistoryFolderPath + @"\" + ActivityLogPath + @"\settings\Details.xml";
                                string Merged = ActualTime.ToString();

                                using (Models.TaskSettings tasks = XmlSerializationManager<Models.TaskSettings>.Deserialize(@filepath))
                                {
                                    if (tasks != null)
                                    {
                                        // A run is kept when the connected URL begins with the
                                        // run's site collection URL, a prefix match, and the run's
                                        // report user is the connected domain user.
                                        if (connectAgent.clientContext.Url.StartsWith(tasks.SourceSite.SiteCollectionURL) && tasks.ReportInfo.reportUserName == connectAgent.domainUserName)
                                        {
                                            HistoryCollectionModel model = new HistoryCollectionModel();
                                            // The Scope value is cast to the SharepointObject enum
                                            // to name the kind of object the report covered.
                                            Pelvera.SPInsight.Utilities.SharepointObject sharePointObject = (Pelvera.SPInsight.Utilities.SharepointObject)tasks.SourceSite.Scope;
                                            model.TaskName = taskName;
                                            model.ReportName = tasks.SourceTaskName;
                                            model.TaskType = taskType;
                                            model.ElapsedTime = Merged;
                                            model.ActivityPath = ActivityLogPath;
                                            model.StartTime = StartTime.ToString();
                                            model.EndTime = EndTime.ToString();
                                            model.SharePointObject = sharePointObject.ToString();
                                            model.URL = tasks.SourceSite.URL;
                                            // When Scope equals 2 the enum name is kept. Otherwise
                                            // a DocumentLibrary or List list type replaces it with
                                            // that list type's name.
                                            if (tasks.SourceSite.Scope == 2)
                                            {
                                                model.SharePointObject = sharePointObject.ToString();
                                            }
                                            else if (tasks.SourceSite.ListType == Models.ListType.DocumentLibrary)
                                            {
                                                model.SharePointObject = Models.ListType.DocumentLibrary.ToString();
                                            }
                                            else if (tasks.SourceSite.ListType == Models.ListType.List)
                                            {
                                                model.SharePointObject = Models.ListType.List.ToString();
                                            }
                                            else
                                            {
                                                model.SharePointObject = sharePointObject.ToString();
                                            }
                                            model.JobId = jobId;
                                            model.Status = UserName;
                                            // Tag holds the full path of the run's activity log
                                            // folder.
                                            model.Tag = System.IO.Path.Combine(TaskManagerBase.TaskHistoryFolderPath, ActivityLogPath);
                                            model.Image = "/Images/takesnapshot.png";
                                            // A link to the exported report is set only when an
                                            // export path is stored, as exportPath\exportFileName.
                                            if (tasks.ScheduleInfo.exportPath != "")
                                                model.ViewReport = tasks.ScheduleInfo.exportPath + @"\" + tasks.ScheduleInfo.exportFileName;
                                            loaded.Add(model);

                                        }

                                    }
                                }
                            }
                        }
                    }
                    // The collection is replaced under syncRoot, and only if no newer
                    // LoadHistoryDetails has started since this one took its generation.
                    lock (historyViewModel.syncRoot)
                    {
                        if (generation == historyLoadGeneration)
                        {
                            historyViewModel.HistoryCollectionModel.Clear();
                            foreach (HistoryCollectionModel item in loaded)
                                historyViewModel.HistoryCollectionModel.Add(item);
                            // An empty result gets one placeholder row whose StartTime reads "No
                            // report history found".
                            if (historyViewModel.HistoryCollectionModel.Count == 0)
                            {
                                HistoryCollectionModel model = new HistoryCollectionModel();
                                model.StartTime = "No report history found";
                                historyViewModel.HistoryCollectionModel.Add(model);
                            }
                        }
                    }

                    // Shows the history track and its search box and hides the loader once this
                    // load has finished.
                    await this.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        track.Visibility = Visibility.Visible;
                        searchHistory.Visibility = Visibility.Visible;
                        ScheduledLoaderImage.Visibility = Visibility.Collapsed;
                    }));
                }
                catch (Exception ex)
                {
                    // Errors while reading the table or a run's Details.xml end this load and are
                    // logged, and the panels are not updated.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "LoadHistoryDetails", ex.Message);
                }
            });
        }

        /// <summary>
        /// Each new selection starts a history load for that job.
        /// </summary>
        private void ScheduledListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                ScheduleTask taskDetails = ScheduledListView.SelectedItem as ScheduleTask;
                if (taskDetails != null)
                    LoadHistoryDetails(taskDetails.TaskName);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "ScheduledListView_SelectionChanged", ex.Message);
            }
        }

        /// <summary>
        /// Sets every history column to a seventh of the history list's width, like the scheduled
        /// list above, and skips widths of 0.
        /// </summary>
        private void SetHistoryColumnWidth()
        {
            try
            {
                double ActualWidth = HistorylistView.ActualWidth;
                if (ActualWidth > 0)
                {
                    for (int i = 0; i < (HistorylistView.View as GridView).Columns.Count; i++)
                    {
                        (HistorylistView.View as GridView).Columns[i].Width = ActualWidth / 7;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "HistorySetColumnWidth", ex.Message);
            }
        }

        /// <summary>
        /// Resizing the container of the history list re-spreads its columns.
        /// </summary>
        private void track_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            SetHistoryColumnWidth();
        }
        /// <summary>
        /// Opens the result view for the double-clicked history run. An item whose ReportName is
        /// the empty string is ignored.
        /// </summary>
        private void HistorylistView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                HistoryCollectionModel selectedItem = HistorylistView.SelectedItem as HistoryCollectionModel;
                if (selectedItem != null && selectedItem.ReportName != "")
                    HistoryViewResult(selectedItem);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "HistorySetColumnWidth", ex.Message);
            }
        }
        /// <summary>
        /// Builds a ViewResult page for one history run and navigates the main window's report
        /// frame to it. The task type picks the report type: T106 audit, T107 security, T108
        /// activity, T109 policy, T110 configuration and T111 the policy usage dashboard. Any other
        /// type falls back to Favourites. The main window's title becomes the report name.
        /// </summary>
        public void HistoryViewResult(HistoryCollectionModel selectedItem)
        {
            var HomeWindow = Application.Current.MainWindow as Home;
            // The page is passed to ViewResult, and the back button is made visible on it.
            ViewResult view = new ViewResult(this);
            view.reportid = selectedItem.TaskName;
            view.txtName.Text = selectedItem.ReportName;
            view.txtislandHeader.Text = "Scheduled Reports";
            view.btnback.Visibility = Visibility.Visible;
            view.layoutRoot.RowDefinitions[0].Height = new GridLength(30, GridUnitType.Auto);
            if (selectedItem != null)
            {
                Models.ReportType reportType;
                if (selectedItem.TaskType == "T111")
                    reportType = Models.ReportType.Policy_Usage_Dashboard;
                else if (selectedItem.TaskType == "T110")
                    reportType = Models.ReportType.Configuration_Reports;
                else if (selectedItem.TaskType == "T109")
                    reportType = Models.ReportType.Policy_Reports;
                else if (selectedItem.TaskType == "T108")
                    reportType = Models.ReportType.Activity_Reports;
                else if (selectedItem.TaskType == "T107")
                    reportType = Models.ReportType.Security_Reports;
                else if (selectedItem.TaskType == "T106")
                    reportType = Models.ReportType.Audit_Reports;
                else
                    reportType = Models.ReportType.Favourites;

                view.reportType = reportType;
                HomeWindow.homeviewmodel.txtTitle.Text = selectedItem.ReportName;
                // The first column of the result grid is collapsed to 0 pixels before the results
                // are shown.
                ColumnDefinition col = view.gridRoot.ColumnDefinitions[0];
                col.Width = new GridLength(0, GridUnitType.Pixel);
                view.ShowResults(selectedItem);

                HomeWindow.homeviewmodel.reportNav.Navigate(view);
            }
        }
        /// <summary>
        /// Adds a breadcrumb with the given title. The current last crumb's Tag becomes "Visible"
        /// when its title differs, and the new crumb starts with Tag "Collapsed". A title already
        /// in the list is not added again. An empty breadcrumb list makes Last throw, which is
        /// logged.
        /// </summary>
        private void AddBreadcrumb(string Title)
        {
            try
            {
                Home HomeWindow = Application.Current.MainWindow as Home;
                Pelvera.SPInsight.Core.BreadcrumbModel lastBreadcrumb = HomeWindow.breadCrumbList.Last<BreadcrumbModel>();
                if (lastBreadcrumb.Title != Title)
                {
                    lastBreadcrumb.Tag = "Visible";
                }
                BreadcrumbModel breadcrumb = new BreadcrumbModel()
                {
                    Title = Title,
                    Tag = "Collapsed"
                };
                if (HomeWindow.breadCrumbList.Where<BreadcrumbModel>((BreadcrumbModel m) => m.Title == Title).FirstOrDefault<BreadcrumbModel>() == null)
                {
                    HomeWindow.breadCrumbList.Add(breadcrumb);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "AddBreadcrumb", ex.Message);
            }
        }

        /// <summary>
        /// Opens a run's exported report file with the program associated with it by the shell.
        /// Nothing happens when ViewReport does not name an existing file. The wait cursor covers
        /// the start of the process.
        /// </summary>
        private void TextBlock_PreviewMouseDown_1(object sender, MouseButtonEventArgs e)
        {
            try
            {
                this.Cursor = Cursors.Wait;
                TextBlock text = sender as TextBlock;
                // The row item is reached through the TextBlock's templated ContentPresenter, as
                // in TextBlock_PreviewMouseDown.
                ContentPresenter pr = text.TemplatedParent as ContentPresenter;
                HistoryCollectionModel model = pr.Content as HistoryCollectionModel;
                if (File.Exists(model.ViewReport))
                {
                    ProcessStartInfo argument = new ProcessStartInfo(model.ViewReport);
                    Process.Start(argument);
                }
                this.Cursor = Cursors.Arrow;

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "TextBlock_PreviewMouseDown", ex.Message);
            }
        }

        /// <summary>
        /// Runs before the key changes the selection, so it loads history for the row selected so
        /// far. The SelectionChanged that may follow starts a newer load, which is the one kept.
        /// </summary>
        private void ScheduledListView_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                ScheduleTask taskDetails = ScheduledListView.SelectedItem as ScheduleTask;
                if (taskDetails != null)
                    LoadHistoryDetails(taskDetails.TaskName);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "ScheduledListView_SelectionChanged", ex.Message);
            }
        }

        /// <summary>
        /// Enter on a selected history run opens its result view, like a double-click.
        /// </summary>
        private void HistorylistView_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                HistoryCollectionModel selectedItem = HistorylistView.SelectedItem as HistoryCollectionModel;
                if (selectedItem != null && e.Key == Key.Return)
                    HistoryViewResult(selectedItem);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageScheduleJobs", "HistorySetColumnWidth", ex.Message);
            }
        }

        /// <summary>
        /// Reloads the scheduled jobs list.
        /// </summary>
        private void Refresh_Click(object sender, RoutedEventArgs e)
        {
            LoadScheduledJobs();
        }
    }
}
