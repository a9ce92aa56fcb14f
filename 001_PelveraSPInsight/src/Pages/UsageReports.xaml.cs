/*
 * A WPF page offers report titles in four list boxes, a recent-reports list read from SQL Server,
 * and a history frame, and opens the chosen report in the home window's report frame. A press,
 * Enter key or double-click on an item first clears the selection in the other three boxes, then
 * passes the item's text to Report_Loaded. Report_Loaded queues the work on the dispatcher,
 * updates the breadcrumb and navigates to a new ViewReport. Press and Enter handlers first go
 * through IIS_log_setting and EnterpriseSeacrhHealthCheck, while double-clicks skip both. The
 * handlers share listItem, _home and _viewReport.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Input;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Models;
using System.Windows.Media;
using DBConnectionString = Pelvera.SPInsight.Core.Models.DataModels.DBConnectionString;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.Models;
using Pelvera.Windows.Management;
using TaskSettings = Pelvera.SPInsight.Core.Models.TaskSettings;


namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for UsageReports.xaml
    /// </summary>
    public partial class UsageReports : Page
    {
        NewReport _newReport;
        /// <summary>
        /// Holds the item last picked by any of the four boxes. A handler whose event has a null
        /// Source keeps the earlier value and acts on it again.
        /// </summary>
        ListBoxItem listItem;
        ConnectAgent _connectAgent;
        /// <summary>
        /// Main window cast to Home, set again by Loaded, UpdateBreadcrumb, IIS_log_setting and
        /// EnterpriseSeacrhHealthCheck; it stays null if the main window is not a Home.
        /// </summary>
        Home _home;
        AllReportsEnum _allReportsID;
        /// <summary>
        /// Newest page built by Report_Loaded, replaced on every open and exposed through
        /// reportAndScheduleTask.
        /// </summary>
        ViewReport _viewReport;
        /// <summary>
        /// Refilled by LoadAllReports and bound as the ItemsSource of RecentReportsBox; being a
        /// plain List, it raises no change notifications.
        /// </summary>
        internal List<ListBoxHistoryModel> recentReportList = new List<ListBoxHistoryModel>();
        TaskSettings taskInfo;
        /// <summary>
        /// Together with recentReportSelection, tracks which pane is showing: ShowNewReports sets
        /// this one, the recent tab sets the other, and the history tab clears both.
        /// </summary>
        bool newReportSelected = false;
        bool recentReportSelection = false;
        System.Windows.Interop.WindowInteropHelper _helper;
        ReportHistoryPage _historyPage = null;
        /// <summary>
        /// Created once, by whichever of Loaded or the history tab runs first, so Frame1 is
        /// navigated to it only once.
        /// </summary>
        HistoryDetails _historyDetails = null;

        /// <summary>
        /// Titles greyed out and disabled in Loaded when the connect agent has no
        /// EnterpriseUsageAnalytics. Contains compares whole strings with ordinal equality, so they
        /// must match the item Content text exactly.
        /// </summary>
        string[] permissionNotSupported = new string[] { "Farm Features", "Web Application Features", "Web Application User Permissions", "Web Part Pages Security", "Content Databases", "Web Application Summary", "Resource Throttling Settings", "Self Service Site Management", "SharePoint Designer Settings - Web Application Level", "Web Application Use Confirmation and Deletion", "Alternate Access Mappings - External Resource", "Data Retrieval Settings", "Managed Paths", "Web Application E-Mail Settings", "Web Application General Settings", "Search Application Managed Properties", "Search Application Crawled Properties" };
        /// <summary>
        /// Titles that IIS_log_setting will not open until IIS log settings exist for the source
        /// agent.
        /// </summary>
        string[] usageAnalyticsNotSupported = new string[] { "Inactive Users", "List Hits", "List Hits - Monthly Usage", "List Visits", "Page Hits", "Page Hits - Monthly Usage", "Page Visits", "Site Hits Summary", "Site Hits Summary - Monthly Usage", "Site Usage Summary", "Site Visitors", "Site Visitors - Monthly Usage", "Stale Documents", "Stale Lists", "Stale Sites" };
        string _pageTitle = "";
       
        /// <summary>
        /// Only stores the arguments. _home stays unset until Loaded, and the new-reports pane
        /// counts as the starting pane.
        /// </summary>
        public UsageReports(NewReport report, ConnectAgent connectAgent, TaskSettings taskSettings)
        {
            InitializeComponent();
            _connectAgent = connectAgent;
            _newReport = report;
            taskInfo = taskSettings;
            newReportSelected = true;
        }

        /// <summary>
        /// Opens the report straight through Report_Loaded, without the IIS settings and evaluation
        /// checks the press and Enter handlers apply. If SelectedItem is not a ListBoxItem, the
        /// cast throws and the exception is only logged.
        /// </summary>
        private void VisitsBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                ActivitiesBox.SelectedItem = null;
                StaleBox.SelectedItem = null;
                ActivityBox.SelectedItem = null;

                listItem = (ListBoxItem)VisitsBox.SelectedItem;
                if (listItem != null)
                {
                    Report_Loaded(listItem.Content.ToString(), false);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("UsageReports", "VisitsBox_MouseDoubleClick", ex.Message);
            }
        }

        /// <summary>
        /// Reveals the current last breadcrumb and appends the title as a collapsed entry unless an
        /// entry with that title already exists. Example: [Home(Collapsed)] with "Site Visitors"
        /// becomes [Home(Visible), Site Visitors(Collapsed)]; opening "Site Visitors" again changes
        /// nothing and adds no duplicate. It also sets _home, which Report_Loaded uses next.
        /// </summary>
        internal void UpdateBreadcrumb(string title)
        {
            string tabHeder = title;
            _home = System.Windows.Application.Current.MainWindow as Home;
            // Last() throws on an empty breadcrumb list; under Report_Loaded that is caught and
            // logged, and the report is not opened.
            BreadcrumbModel pagedetails = _home.breadCrumbList.Last();
            if (pagedetails.Title != tabHeder)
            {
                pagedetails.Tag = "Visible";
            }

            BreadcrumbModel newHeader = new BreadcrumbModel() { Title = tabHeder, Tag = "Collapsed" };
            if (_home.breadCrumbList.Where(m => m.Title == tabHeder).FirstOrDefault() == null)
            {
                _home.breadCrumbList.Add(newHeader);
            }
        }

        private void StaleBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                VisitsBox.SelectedItem = null;
                ActivityBox.SelectedItem = null;
                ActivitiesBox.SelectedItem = null;

                listItem = (ListBoxItem)StaleBox.SelectedItem;
                if (listItem != null)
                {
                    Report_Loaded(listItem.Content.ToString(), false);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("UsageReports", "StaleBox_MouseDoubleClick", ex.Message);
            }
        }

        private void ActivitiesBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                VisitsBox.SelectedItem = null;
                StaleBox.SelectedItem = null;
                ActivityBox.SelectedItem = null;

                listItem = (ListBoxItem)ActivitiesBox.SelectedItem;
                if (listItem != null)
                {
                    Report_Loaded(listItem.Content.ToString(), false);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("UsageReports", "SummaryBox_MouseDoubleClick", ex.Message);
            }
        }

        /// <summary>
        /// Opens before clearing the other boxes, which causes no race because Report_Loaded only
        /// queues the work.
        /// </summary>
        private void ActivityBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                listItem = (ListBoxItem)ActivityBox.SelectedItem;
                if (listItem != null)
                {
                    Report_Loaded(listItem.Content.ToString(), false);
                }
                StaleBox.SelectedItem = null;
                ActivitiesBox.SelectedItem = null;
                VisitsBox.SelectedItem = null;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("UsageReports", "ActivityBox_MouseDoubleClick", ex.Message);
            }
        }

        /// <summary>
        /// Opens a report in the home window's report frame. The work is queued to the dispatcher
        /// from a pool thread, so this returns at once and the report opens later on the UI thread.
        /// A null title does nothing. Exceptions raised while opening are logged and never reach
        /// the caller.
        /// </summary>
        // The names the context page and the notification code (Resources/Generic) call
        // Report_Loaded and the opened report by.
        internal void DisplayReportDetail(string reportTitle, bool IsScheduleSettingsNeedToApply, bool isDashBoardTask, NavigationType NavigateType) { Report_Loaded(reportTitle, IsScheduleSettingsNeedToApply, isDashBoardTask, NavigateType); }
        /// <summary>
        /// Same as DisplayReportDetail but also hands TaskName on, which Report_Loaded copies into
        /// ReportProperties.TaskName.
        /// </summary>
        internal void ExecuteReport(string reportTitle, bool IsScheduleSettingsNeedToApply, bool isDashBoardTask, NavigationType NavigateType, string TaskName) { Report_Loaded(reportTitle, IsScheduleSettingsNeedToApply, isDashBoardTask, NavigateType, TaskName); }
        /// <summary>
        /// Because the report is built later on the dispatcher, reading this right after a call can
        /// still return the previous page or null.
        /// </summary>
        internal ViewReport reportAndScheduleTask { get { return _viewReport; } }
        /// <summary>
        /// These four behave exactly like ExecuteReport.
        /// </summary>
        internal void LoadReportsCenter(string reportTitle, bool IsScheduleSettingsNeedToApply, bool isDashBoardTask, NavigationType NavigateType, string TaskName) { Report_Loaded(reportTitle, IsScheduleSettingsNeedToApply, isDashBoardTask, NavigateType, TaskName); }
        internal void LoadReport(string reportTitle, bool IsScheduleSettingsNeedToApply, bool isDashBoardTask, NavigationType NavigateType, string TaskName) { Report_Loaded(reportTitle, IsScheduleSettingsNeedToApply, isDashBoardTask, NavigateType, TaskName); }
        internal void SelectScheduleTask(string reportTitle, bool IsScheduleSettingsNeedToApply, bool isDashBoardTask, NavigationType NavigateType, string TaskName) { Report_Loaded(reportTitle, IsScheduleSettingsNeedToApply, isDashBoardTask, NavigateType, TaskName); }
        internal void SelectionChanged(string reportTitle, bool IsScheduleSettingsNeedToApply, bool isDashBoardTask, NavigationType NavigateType, string TaskName) { Report_Loaded(reportTitle, IsScheduleSettingsNeedToApply, isDashBoardTask, NavigateType, TaskName); }
        // The dashboard picks its reports by position in the hits and visits list and in the summary list.
        internal ListBox cmb_DateRange { get { return VisitsBox; } }
        internal ListBox cmbSummaryDateCriteria { get { return ActivitiesBox; } }

        /// <summary>
        /// The Optional parameters let callers omit the last three: they then arrive as false, the
        /// default NavigationType value and null.
        /// </summary>
        internal void Report_Loaded(string reportTitle, bool IsScheduleSettingsNeedToApply, [Optional] bool isDashBoardTask, [Optional] NavigationType NavigateType, [Optional] string TaskName)
        {
            Task.Run(async () =>
            {
                await Dispatcher.BeginInvoke(new Action(() =>
                {
                    try
                    {
                        // A null title leaves the breadcrumb, title text and frame untouched.
                        if (reportTitle != null)
                        {
                            // Must come first: it assigns _home, which the next lines dereference.
                            UpdateBreadcrumb(reportTitle);

                            // Report settings are built from the connect agent's URL, user and
                            // agent fields, so every report opened from this page targets that
                            // agent.
                            ReportProperties reportProperties = new ReportProperties(reportTitle, _connectAgent._url, _connectAgent._Usr, _connectAgent.clearTestAgent);
                            reportProperties.TaskName = TaskName;
                            _home.reportContainer.reportTitle.Text = reportTitle;
                            _viewReport = new ViewReport(reportProperties, taskInfo, ReportType.Report, IsScheduleSettingsNeedToApply, isDashBoardTask);
                            // Set before the Navigate call, so the page already carries the
                            // navigation type when it is shown.
                            _viewReport.navigationType = NavigateType;
                            _home.reportContainer.reportFrame.Navigate(_viewReport);
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "Navigating", errorMessage: ex.Message);
                    }
                }));
            });
        }

        /// <summary>
        /// Version 12 agents lose two metadata titles from ActivityBox. Unsupported titles are
        /// greyed out when usage analytics is off, and the history frame is created if needed. Any
        /// failure in the first part skips the rest, but _home is still assigned at the end.
        /// </summary>
        private void UsageReports_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                if (_connectAgent.agentSettingsData != null && _connectAgent.agentSettingsData.Version.Major == 12)
                {
                    // After RemoveAt, i steps back so the item that slid into slot i is tested
                    // too. Example: [A, List Item Metadata, Managed Metadata Collection, B]: at
                    // i=1 the first is removed and i returns to 0; at i=1 again the second is
                    // removed; B is kept.
                    for (int i = 0; i < ActivityBox.Items.Count; i++)
                    {
                        // A non-ListBoxItem entry gives null here, and the Content access throws
                        // into the outer catch.
                        ListBoxItem lstItem = ActivityBox.Items[i] as ListBoxItem;
                        if (lstItem.Content.ToString() == "List Item Metadata"  || lstItem.Content.ToString() == "Managed Metadata Collection")
                        {
                            ActivityBox.Items.RemoveAt(i);
                            i--;
                        }
                    }
                    ActivityBox.Items.Refresh();
                }
                if (_historyDetails == null)
                {
                    _historyDetails = new HistoryDetails(ReportType.Report, _connectAgent, taskInfo);
                    Frame1.Navigate(_historyDetails);
                }
                try
                {
                    // Items stay in the lists but are disabled and drawn dark grey, so each box
                    // keeps its full layout.
                    if (!_connectAgent.EnterpriseUsageAnalytics)
                    {
                        // foreach casts each entry to ListBoxItem; an entry of another type
                        // throws, and the boxes not yet processed stay as they were.
                        foreach (ListBoxItem item in VisitsBox.Items)
                        {
                            if (permissionNotSupported.Contains(item.Content.ToString()))
                            {
                                item.IsEnabled = false;
                                item.Foreground = System.Windows.Media.Brushes.DarkGray;
                            }
                        }

                        foreach (ListBoxItem item in StaleBox.Items)
                        {
                            if (permissionNotSupported.Contains(item.Content.ToString()))
                            {
                                item.IsEnabled = false;
                                item.Foreground = System.Windows.Media.Brushes.DarkGray;
                            }
                        }

                        foreach (ListBoxItem item in ActivitiesBox.Items)
                        {
                            if (permissionNotSupported.Contains(item.Content.ToString()))
                            {
                                item.IsEnabled = false;
                                item.Foreground = System.Windows.Media.Brushes.DarkGray;
                            }
                        }

                        foreach (ListBoxItem item in ActivityBox.Items)
                        {
                            if (permissionNotSupported.Contains(item.Content.ToString()))
                            {
                                item.IsEnabled = false;
                                item.Foreground = System.Windows.Media.Brushes.DarkGray;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "usageReports_Loaded", errorMessage: ex.Message);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "usageReports_Loaded", errorMessage: ex.Message);
            }

            // Outside the try blocks, so _home is set even when the work above failed.
            _home = System.Windows.Application.Current.MainWindow as Home;
        }

        /// <summary>
        /// Lists every distinct job name of type T108, ordered by how often it occurs, so the
        /// most-run report comes first. Example: rows A, B, A give [A, B]. Each row becomes a model
        /// with JobID "0". An empty result swaps the list panel for the no-recent-reports message.
        /// </summary>
        public void LoadAllReports()
        {
            try
            {
                // Cleared before connecting; if the query then fails, the list stays empty, but
                // the box shows no change until the next Refresh.
                recentReportList.Clear();
                DBConnectionString dbConnectionString = new DBConnectionString();
                string connectionString = dbConnectionString.GetConnectionString();
                using (SqlConnection connection = new SqlConnection(connectionString))
                {
                    connection.Open();
                    SqlCommand command = new SqlCommand("select JobName from dbo.Job where JobType='T108' group by JobName order by COUNT(JobName) desc", connection);
                    SqlDataReader reader = command.ExecuteReader();
                    if (reader.HasRows)
                    {
                        while (reader.Read())
                        {
                            string _jobName = "";
                            _jobName = reader[0].ToString();
                            recentReportList.Add(new ListBoxHistoryModel { TaskName = _jobName, JobID = "0", TaskType = "T108" });
                        }
                        // The same list object is assigned every time, so Items.Refresh is what
                        // makes the box show the new rows.
                        RecentReportsBox.ItemsSource = recentReportList;
                        RecentReportsBox.Items.Refresh();
                        RecentBlockStackPanel.Visibility = System.Windows.Visibility.Visible;
                        NoRecentReports.Visibility = System.Windows.Visibility.Collapsed;
                    }
                    else
                    {
                        RecentBlockStackPanel.Visibility = System.Windows.Visibility.Collapsed;
                        NoRecentReports.Visibility = System.Windows.Visibility.Visible;
                    }
                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "LoadAllReports", errorMessage: ex.Message);
            }
        }

        /// <summary>
        /// Switches to the recent pane and reloads it from the database on every click.
        /// </summary>
        private void RecentTextBlock_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                RecentReportsGrid.Visibility = System.Windows.Visibility.Visible;
                newReportsTabPage.Visibility = System.Windows.Visibility.Collapsed;
                HistoryTabPage.Visibility = System.Windows.Visibility.Collapsed;

                recentReportSelection = true;
                newReportSelected = false;

                LoadAllReports();
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "RecentTextBlock_MouseLeftButtonDown", errorMessage: ex.Message);
            }
        }

        private void ShowNewReports()
        {
            try
            {
                RecentReportsGrid.Visibility = System.Windows.Visibility.Collapsed;
                newReportsTabPage.Visibility = System.Windows.Visibility.Visible;
                HistoryTabPage.Visibility = System.Windows.Visibility.Collapsed;

                recentReportSelection = false;
                newReportSelected = true;
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "ShowNewReports", errorMessage: ex.Message);
            }
        }

        private void NewReportsTextBox_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            ShowNewReports();
        }

        /// <summary>
        /// With nothing selected, the as cast yields null and the TaskName access throws; that is
        /// only logged. The stored job name is used as the report title, and the IIS settings and
        /// evaluation checks are skipped.
        /// </summary>
        private void RecentReportsBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                ListBoxHistoryModel _rptHistoryModel = RecentReportsBox.SelectedItem as ListBoxHistoryModel;

                Report_Loaded(_rptHistoryModel.TaskName, false);
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "RecentReportsBox_MouseDoubleClick", errorMessage: ex.Message);
            }
        }

        /// <summary>
        /// Switches to the history pane and creates its page only if Loaded has not already done
        /// so.
        /// </summary>
        private void HistoriesTextBlock_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                RecentReportsGrid.Visibility = System.Windows.Visibility.Collapsed;
                newReportsTabPage.Visibility = System.Windows.Visibility.Collapsed;
                HistoryTabPage.Visibility = System.Windows.Visibility.Visible;

                recentReportSelection = false;
                newReportSelected = false;

                if (_historyDetails == null)
                {
                    _historyDetails = new HistoryDetails(ReportType.Report, _connectAgent, taskInfo);
                    Frame1.Navigate(_historyDetails);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "HistoriesTextBlock_MouseLeftButtonDown", errorMessage: ex.Message);
            }
        }

        private void MainTabControl_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // SelectionChanged bubbles up from the list boxes inside the tabs. Requiring a
                // TabControl source keeps every list click from reloading the recent reports; only
                // switching to the second tab does.
                if (e.Source is TabControl && MainTabControl.SelectedIndex == 1)
                {
                    LoadAllReports();
                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "MainTabControl_SelectionChanged", errorMessage: ex.Message);
            }
        }

        /// <summary>
        /// For titles in usageAnalyticsNotSupported, IIS log settings for taskInfo.SourceAgent are
        /// looked up. If none are found, IISSettingsDialog is shown modally and the settings are
        /// read again. Example: "Site Visitors" with no entry shows the dialog, and the report
        /// opens only if an entry exists afterwards and the evaluation check passes. Other titles
        /// need only the evaluation check.
        /// </summary>
        private void IIS_log_setting(ListBoxItem lstAgents)
        {            
            try
            {
                // Content is read here before the null test further down, so a null item throws at
                // this point; every caller passes a non-null item.
                if (usageAnalyticsNotSupported.Contains(lstAgents.Content.ToString()))
                {
                    string configFolderPath = Pelvera.SPInsight.Core.TaskManagerBase.ConfigFolderPath;
                    // CreateInstance(false) is tried first, and CreateInstance(true) is the
                    // fallback when it returns null.
                    var iisModels = IISSettings.CreateInstance(false);
                    if (iisModels == null)
                        iisModels = IISSettings.CreateInstance(true);

                    // Matches on agent name and takes the first entry found.
                    var iISSettingsClasses = iisModels.IISLogList.ToList().Where(m => m.AgentName == taskInfo.SourceAgent.AgentName);
                    IISSettings.IISSettingsClass iISSettingsClass = iISSettingsClasses.FirstOrDefault();
                    if (iISSettingsClass == null)
                    {
                        IISSettingsDialog iISSettings = new IISSettingsDialog(taskInfo, _connectAgent);
                        _home = System.Windows.Application.Current.MainWindow as Home;
                        iISSettings.Owner = _home;
                        iISSettings.Activate();
                        // ShowDialog blocks until the dialog closes; the settings are reloaded
                        // afterwards to see whether an entry was added.
                        iISSettings.ShowDialog();

                        var configFolderPath1 = Pelvera.SPInsight.Core.TaskManagerBase.ConfigFolderPath;
                        var iisModelsnew = IISSettings.CreateInstance(false);

                        var iISSettingsClassesnew = iisModelsnew.IISLogList.ToList().Where(m => m.AgentName == taskInfo.SourceAgent.AgentName);
                        IISSettings.IISSettingsClass iISSettingsClassnew = iISSettingsClassesnew.FirstOrDefault();

                        // The && order runs the evaluation check only once settings exist, because
                        // a failed check also navigates the main frame away.
                        if (iISSettingsClassnew != null && EnterpriseSeacrhHealthCheck() && lstAgents != null)
                        {
                            Report_Loaded(lstAgents.Content.ToString(), false);
                        }
                    }
                    else if (EnterpriseSeacrhHealthCheck() && lstAgents != null)
                    {
                        Report_Loaded(lstAgents.Content.ToString(), false);
                    }
                }
                else if (EnterpriseSeacrhHealthCheck() && lstAgents != null)
                {
                    Report_Loaded(lstAgents.Content.ToString(), false);
                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "IIS_log_setting()", errorMessage: ex.Message);
            }
        }

        /// <summary>
        /// Preview events tunnel down before the ListBox changes its selection, so the item comes
        /// from e.Source instead of SelectedItem. A press that does not land on a ListBoxItem makes
        /// the cast throw, and that is only logged.
        /// </summary>
        private void VisitsBox_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                ActivitiesBox.SelectedItem = null;
                StaleBox.SelectedItem = null;
                ActivityBox.SelectedItem = null;
                if (e.Source != null)
                {
                    listItem = (ListBoxItem)e.Source;
                }
                if(listItem != null)
                { IIS_log_setting(listItem); }                
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "VisitsBox_PreviewMouseDown()", errorMessage: ex.Message);
            }
        }

        private void StaleBox_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                VisitsBox.SelectedItem = null;
                ActivityBox.SelectedItem = null;
                ActivitiesBox.SelectedItem = null;
                if (e.Source != null)
                {
                    listItem = (ListBoxItem)e.Source;
                }
                if (listItem != null)
                { IIS_log_setting(listItem); }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "StaleBox_PreviewMouseDown()", errorMessage: ex.Message);
            }
        }

        private void SummaryBox_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                VisitsBox.SelectedItem = null;
                StaleBox.SelectedItem = null;
                ActivityBox.SelectedItem = null;
                if (e.Source != null)
                {
                    listItem = (ListBoxItem)e.Source;
                }
                if (listItem != null)
                { IIS_log_setting(listItem); }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "SummaryBox_PreviewMouseDown()", errorMessage: ex.Message);
            }
        }

        /// <summary>
        /// Unlike the other three boxes, this one skips the IIS settings step and runs the
        /// evaluation check before even reading the pressed item.
        /// </summary>
        private void ActivityBox_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                VisitsBox.SelectedItem = null;
                StaleBox.SelectedItem = null;
                ActivitiesBox.SelectedItem = null;

                if (EnterpriseSeacrhHealthCheck())
                {
                    if (e.Source != null)
                    {
                        listItem = ((ListBoxItem)e.Source);
                    }
                    if (listItem != null)
                        Report_Loaded(listItem.Content.ToString(), false);
                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "ActivityBox_PreviewMouseDown()", errorMessage: ex.Message);
            }
        }

        /// <summary>
        /// Key.Return has the same value as Key.Enter. For a key event, e.Source is the focused
        /// element, normally the ListBoxItem with keyboard focus.
        /// </summary>
        private void VisitsBox_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    ActivitiesBox.SelectedItem = null;
                    StaleBox.SelectedItem = null;
                    ActivityBox.SelectedItem = null;

                    if (e.Source != null)
                    {
                        listItem = (ListBoxItem)e.Source;
                    }

                    if (listItem != null)
                    { IIS_log_setting(listItem); }
                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "VisitsBox_KeyDown()", errorMessage: ex.Message);
            }
        }

        private void StaleBox_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    VisitsBox.SelectedItem = null;
                    ActivityBox.SelectedItem = null;
                    ActivitiesBox.SelectedItem = null;

                    if (e.Source != null)
                    {
                        listItem = (ListBoxItem)e.Source;
                    }

                    if (listItem != null)
                    { IIS_log_setting(listItem); }
                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "StaleBox_KeyDown()", errorMessage: ex.Message);
            }
        }

        private void SummaryBox_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    VisitsBox.SelectedItem = null;
                    StaleBox.SelectedItem = null;
                    ActivityBox.SelectedItem = null;

                    if (e.Source != null)
                    {
                        listItem = (ListBoxItem)e.Source;
                    }

                    if (listItem != null)
                    { IIS_log_setting(listItem); }
                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "SummaryBox_KeyDown()", errorMessage: ex.Message);
            }
        }

        private void ActivityBox_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    VisitsBox.SelectedItem = null;
                    StaleBox.SelectedItem = null;
                    ActivitiesBox.SelectedItem = null;

                    if (EnterpriseSeacrhHealthCheck())
                    {
                        // There is no null test on e.Source here, but casting null gives null, so
                        // a null source opens nothing.
                        listItem = (ListBoxItem)e.Source;
                        if (listItem != null)
                            Report_Loaded(listItem.Content.ToString(), false);
                    }
                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "ActivityBox_KeyDown()", errorMessage: ex.Message);
            }
        }

        /// <summary>
        /// Returns false when the evaluation period has expired or the license type is Trial, first
        /// navigating the home window's main frame to AgentNotExits with its ChangeAgent control
        /// shown. Any exception also returns false, so a failed check never opens a report. Only
        /// the press and Enter paths call this; the double-click handlers do not.
        /// </summary>
        private bool EnterpriseSeacrhHealthCheck()
        {
            try
            {
                if (Product.IsEvalPeriodExpired || Product.EvalType == EvalTypeEnum.Trial)
                {
                    _home = System.Windows.Application.Current.MainWindow as Home;
                    AgentNotExits agentNotExit = new AgentNotExits(_home);
                    agentNotExit.ChangeAgent.Visibility = Visibility.Visible;
                    _home.mainFrame.Navigate(agentNotExit);
                    return false;
                }
                return true;
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(taskName: "UsageReports", applicationPath: "CheckEvalForReports()", errorMessage: ex.Message);
                return false;
            }
        }
    }
}
