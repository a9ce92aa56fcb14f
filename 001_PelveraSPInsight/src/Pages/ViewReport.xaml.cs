/*
 * Hosts one report as a WPF page with two tabs in menuListBox: index 0 shows the ReportOptions
 * page and index 1 shows the ViewResult page, both inside contentFrame. Each constructor builds
 * both pages from the same report properties, task settings and report type; the Edit Task
 * constructor also passes a job id. On Loaded, after the SQL password check passes,
 * CheckReportState finds the report's most recent job in the database and copies the settings
 * saved for that run back into the report properties. It then picks the tab and the result page's
 * state from the job's status. Setting menuListBox.SelectedIndex raises
 * PreviewPage_SelectionChanged, which does the actual navigation.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;
namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for viewreport.xaml
    /// </summary>
    public partial class ViewReport : Page
    {
        #region Global Declarations

        /// <summary>
        /// Report being shown; the constructors hand it to both ReportOptions and ViewResult, and
        /// CheckReportState later overwrites its scope, dates, user names and other fields with
        /// values from a saved snapshot.
        /// </summary>
        public ReportProperties _reportProperties;
        /// <summary>
        /// jobId is set only by the Edit Task constructor; while it is 0, CheckReportState looks
        /// the job up by name, URL and user instead of by id.
        /// </summary>
        internal Home homeWindow; internal int jobId;
        /// <summary>
        /// jobName is filled from the report name on Loaded and is the name CheckReportState
        /// matches jobs against; description holds the last heading the Description getter picked.
        /// </summary>
        internal ReportOptions reportOptions; internal string jobName = "", reportText = ""; internal string description = "";
        /// <summary>
        /// isScheduleSettingsNeedToApply is set only by the add-task constructor; when true,
        /// CheckReportState opens the options tab and does not copy the job's task name.
        /// </summary>
        internal TaskSettings taskSettings; internal ReportType reportType; internal bool isScheduleSettingsNeedToApply;
        /// <summary>
        /// jobUniqueId holds the id of the job CheckReportState found; while it is 0, none of the
        /// status branches there are taken.
        /// </summary>
        internal NavigationType navigationType; internal bool isDashboardTask; internal ViewResult viewResult; internal int jobUniqueId;
        internal bool isPublish;

        // The names the report options page uses for the result page, the options page and the frame.
        internal ViewResult reportResult { get { return viewResult; } }
        /// <summary>
        /// Returns the same ViewResult object as reportResult.
        /// </summary>
        internal ViewResult reportPage { get { return viewResult; } }
        /// <summary>
        /// reportFrame and innerFrame both return contentFrame, and reportTabControl returns the
        /// tab list.
        /// </summary>
        internal Frame reportFrame { get { return contentFrame; } }
        internal ListBox reportTabControl { get { return menuListBox; } }
        /// <summary>
        /// Read-write alias for navigationType.
        /// </summary>
        internal NavigationType Bindtype { get { return navigationType; } set { navigationType = value; } }
        internal Frame innerFrame { get { return contentFrame; } }

        #endregion

        #region Constructors

        /// <summary>
        /// Builds only the XAML controls; the report, options page and result page keep their
        /// default values.
        /// </summary>
        public ViewReport()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Reads through _reportProperties, so it needs one of the constructors that set it.
        /// </summary>
        public string ReportName { get { return _reportProperties.Name; } }
        public string Description
        {
            get
            {
                // Maps reportType to a category heading and stores it in description; a type with
                // no branch here returns whatever description last held.
                if (reportType == ReportType.Compliance)
                {
                    description = "Audit and Compliance";
                }
                else if (reportType == ReportType.Security)
                {
                    description = "Security Reports";
                }
                else if (reportType == ReportType.Policy)
                {
                    description = "Policy Reports";
                }
                else if (reportType == ReportType.Usage)
                {
                    description = "Usage Reports";
                }
                else if (reportType == ReportType.Configuration)
                {
                    description = "Configuration Reports";
                }
                else if (reportType == ReportType.Inventory)
                {
                    description = "Inventory Reports";
                }
                return description;
            }

        }
        /// <summary>
        /// Constructor for add task
        /// </summary>
        /// <param name="reportProperties">instance of reports</param>
        public ViewReport(ReportProperties reportProperties, TaskSettings taskSettings, ReportType reportType,
                                    bool IsScheduleSettingsNeedToApply, bool isDashboardTask)
        {
            InitializeComponent();
            _reportProperties = reportProperties;
            this.taskSettings = taskSettings;
            this.reportType = reportType;
            isScheduleSettingsNeedToApply = IsScheduleSettingsNeedToApply;
            this.isDashboardTask = isDashboardTask;
            // Only this constructor passes its two flags to ReportOptions; the schedule and edit
            // constructors pass false for both.
            reportOptions = new ReportOptions(_reportProperties, this.taskSettings, this.reportType, isScheduleSettingsNeedToApply, isDashboardTask);
            // The result page receives this page as well, so it can reach the members of this
            // class.
            viewResult = new ViewResult(_reportProperties, this, this.taskSettings, this.reportType);

        }

        /// <summary>
        /// Constructor for schedule setting page
        /// </summary>
        public ViewReport(ReportProperties reportProperties, TaskSettings taskSettings, ReportType reportType)
        {
            InitializeComponent();
            _reportProperties = reportProperties;
            this.taskSettings = taskSettings;
            this.reportType = reportType;
            reportOptions = new ReportOptions(_reportProperties, this.taskSettings, this.reportType, false, false);
            viewResult = new ViewResult(_reportProperties, this, this.taskSettings, this.reportType);

        }

        /// <summary>
        /// Constructor for Edit Task
        /// </summary>
        public ViewReport(ReportProperties reportProperties, TaskSettings taskSettings, ReportType reportType, int jobID)
        {
            InitializeComponent();
            _reportProperties = reportProperties;
            this.taskSettings = taskSettings;
            this.reportType = reportType;
            jobId = jobID;
            reportOptions = new ReportOptions(_reportProperties, this.taskSettings, this.reportType, false, false);
            // The job id also goes to ViewResult, so the result page is tied to the edited job
            // from the start.
            viewResult = new ViewResult(_reportProperties, this, this.taskSettings, this.reportType, jobID);
        }
        #endregion

        #region Page Events

        private void PreviewPage_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Runs both on user clicks and when CheckReportState sets SelectedIndex, so the code
            // that chooses a tab also triggers the navigation.
            if (menuListBox.SelectedIndex == 0)
            {
                contentFrame.Navigate(reportOptions);
                // Clears the browse field's Tag each time the options tab is shown.
                reportOptions.txtBrowseCurrentSiteCollectionURL.Tag = null;

            }
            else if (menuListBox.SelectedIndex == 1)
            {
                // Before the results are shown, the dos element is collapsed and the first column
                // of dob is narrowed to 35 pixels.
                viewResult.dos.Visibility = Visibility.Collapsed;
                viewResult.dob.ColumnDefinitions[0].Width = new GridLength(35, GridUnitType.Pixel);
                contentFrame.Navigate(viewResult);
            }
        }

        private void viewreport_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Expects the main window to be Home; its members are used later in this handler.
                Home home = Application.Current.MainWindow as Home;

                // Must run before CheckReportState, which matches jobs against jobName when no job
                // id was given.
                jobName = _reportProperties.Name;

                // The "ViewReport" menu supplies the tab items that menuListBox binds to.
                MetroMenu menu = new MetroMenu("ViewReport");
                menuListBox.DataContext = menu;

                // The job lookup runs only when the SQL password check passes; otherwise Home's
                // bls frame shows an AgentNotExits page naming the stored profile's user.
                if (home.CheckPasswordForSql())
                {
                    CheckReportState();
                }
                else
                {
                    // The file path is set before CreateInstance reads the configuration from the
                    // task manager's config folder.
                    ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
                     ConfigurationSettings settings = ConfigurationSettings.CreateInstance(false);
                    if (settings != null)
                    {
                        AgentNotExits agentNotExists = new AgentNotExits(home);
                        agentNotExists.bst.Text = "Unable to establish SQL connection as the stored profile '"+ settings.SourceSQL.Username + "' is not found.\nPlease create a new stored profile for SQL Server connection in Profile Manager applet.";
                        home.bls.Navigate(agentNotExists);
                    }
                }

                // Runs whether or not the password check passed.
                home.contextPage.ccr();

            }
            catch (Exception ex)
            {
                // Errors are logged and not rethrown, so the page stays on whatever tab had
                // already been selected.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewReports", "viewreport_Loaded", ex.Message);
            }

        }

        public void CheckReportState()
        {
            try
            {
                DBConnectionString connectionString = new DBConnectionString();
                string connection = connectionString.GetConnectionString();
                Job job;
                // The context is disposed at the end of this block; FirstOrDefault has already
                // loaded the job, so job is still usable below.
                using (SharePointContext cts = new SharePointContext(connection))
                {
                    if (jobId == 0)
                    {
                        // With no job id, the match is on job name, trimmed URL and user name, and
                        // the highest uniqueId wins: if runs 4 and 9 both match, run 9 is used.
                        job = cts.Jobs.Where(m => m.JobName == jobName && m.URL.Trim() == _reportProperties.Url.Trim() && m.UserName == _reportProperties.UserName).OrderByDescending(m => m.uniqueId).FirstOrDefault();
                    }
                    else
                    {
                        job = cts.Jobs.Where(m => m.uniqueId == jobId).OrderByDescending(m => m.uniqueId).FirstOrDefault();
                    }
                   
                }

                if (job != null)
                {
                    // Loads the settings saved in the history folder for this particular run, not
                    // the task's current settings.
                    TaskSettings snapshotSettings = GetSnapShotSettings(job.TaskName, job.JobType, job.uniqueId.ToString());
                    jobUniqueId = job.uniqueId;
                    // Tells the result page which run to display.
                    viewResult.resultJobId = jobUniqueId;
                    // The task name is copied only when the page was opened without a job id and
                    // without the schedule flag.
                    if (jobId == 0 && !isScheduleSettingsNeedToApply)
                    {
                        _reportProperties.TaskName = job.TaskName;
                    }

                    // If no snapshot could be read, the report properties keep the values they
                    // were constructed with.
                    if (snapshotSettings != null)
                    {
                        _reportProperties.Scope = snapshotSettings.ReportInfo.reportScope;
                        _reportProperties.StartDate = snapshotSettings.ReportInfo.reportStartDate;
                        _reportProperties.EndDate = snapshotSettings.ReportInfo.reportEndDate;
                        _reportProperties.Days = snapshotSettings.ReportInfo.reportDays;
                        _reportProperties.DateRange = snapshotSettings.ReportInfo.ReportdateRange;
                        _reportProperties.UserName = snapshotSettings.ReportInfo.reportUserName;
                        _reportProperties.reportADUsers = snapshotSettings.ReportInfo.reportADUserNames;
                        _reportProperties.reportADScope = snapshotSettings.ReportInfo.reportADScope;
                        _reportProperties.ADServerName = snapshotSettings.ReportInfo.ADServerName;
                        _reportProperties.ListTemplates = snapshotSettings.ReportInfo.ListTemplates;
                        _reportProperties.isLastVisitedDateNeeded = snapshotSettings.ReportInfo.IsLastVisitedDateNeeded;
                    }
                }
                // Schedule and dashboard openings always start on the options tab as a new report,
                // whatever the job's status.
                if (isScheduleSettingsNeedToApply || isDashboardTask)
                {
                    menuListBox.SelectedIndex = 0;
                    viewResult.reportViewState = ReportState.NewReport;
                }
                else if (jobUniqueId != 0 && job.Status == TaskStatus.Completed)
                {
                    // A page already set to show report history keeps that state; otherwise a
                    // completed job shows its last run.
                    if (viewResult.reportViewState != ReportState.HistoryOfReport)
                    {
                        viewResult.reportViewState = ReportState.LastRunReport;
                    }
                    menuListBox.SelectedIndex = 1;
                    // Focus is moved to the reset-column-widths button of the results page.
                    viewResult.btnResetColumnWidths.Focus();
                }
                else if (jobUniqueId != 0 && job.Status == TaskStatus.Started)
                {
                    // A running job opens the results tab in status mode.
                    menuListBox.SelectedIndex = 1;
                    viewResult.reportViewState = ReportState.StatusReport;
                }
                else if (jobUniqueId != 0 && job.Status == TaskStatus.TerminatedAbnormally)
                {
                    // A job that ended abnormally still opens its last run on the results tab.
                    menuListBox.SelectedIndex = 1;
                    viewResult.reportViewState = ReportState.LastRunReport;

                }
                else
                {
                    // Any other case, including no job found or another status, opens the options
                    // tab as a new report.
                    menuListBox.SelectedIndex = 0;
                    viewResult.reportViewState = ReportState.NewReport;
                }

            }
            catch (Exception ex)
            {
                // A failed lookup is only logged, so the tab selection may stay unset.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewReports", "CheckReportState", ex.Message);
            }
        }
        private void viewreport_Unloaded(object sender, System.Windows.Navigation.NavigatingCancelEventArgs e)
        {
            // Hides Home's process status popup when the page is left.
            Home home = Application.Current.MainWindow as Home;
            home.ProcessStatusPopup.Visibility = Visibility.Collapsed;
           
        }
        /// <summary>
        /// Builds the snapshot folder as TaskHistoryFolderPath, then the run's history folder, then
        /// "settings", and reads the task's settings file from that folder.
        /// </summary>
        public TaskSettings GetSnapShotSettings(string taskName, string taskType,string jobId)
        {
            TaskSettings settings = null;

            TaskHistoryBase taskHistory = new TaskHistoryBase(taskName, taskType);
            string historyFolder = taskHistory.GetHistoryPath(taskName, taskType, jobId);
            string snapShotSettings = TaskManagerBase.TaskHistoryFolderPath + "\\" + historyFolder + "\\settings";

            string settingsFile = TaskBase.GetTaskSettingsFile(taskName, snapShotSettings);

            // Deserializes the settings XML into a TaskSettings object; the null check below
            // handles a null result.
            settings = XmlSerializationManager<TaskSettings>.Deserialize(settingsFile);

            if (settings != null)
            {
                // TaskSettingsPath is pointed at the snapshot folder before Read is called.
                settings.TaskSettingsPath = snapShotSettings;
                settings.Read();
                 
            }
            return settings;


        }
        #endregion

        #region Navigation Events

        private void viewreport_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            try
            {
                // F11 toggles the menu area only while the results page is in contentFrame.
                if (contentFrame.Content is ViewResult && e.Key == System.Windows.Input.Key.F11)
                {
                    ToggleMenuArea();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewReports", "viewreport_KeyDown", ex.Message);
            }
        }

        internal void ToggleMenuArea()
        {
            Home home = Application.Current.MainWindow as Home;
            // The Auto width that the else branch sets on Home's first menu column marks the menu
            // as visible; when it is found, the menu is hidden and the column is set to zero
            // width.
            if (home.contextPage.contextGrid.ColumnDefinitions[0].Width == new GridLength(30, GridUnitType.Auto))
            {
                home.contextPage.menuBorder.Visibility = Visibility.Collapsed;
                home.contextPage.contextGrid.ColumnDefinitions[0].Width = new GridLength(0);

                if (viewReportPage != null)
                {
                    // menuPanel is hidden too when viewReportPage is present.
                    viewReportPage.menuPanel.Visibility = Visibility.Collapsed;
                }

                // Only one of the full-screen and normal-view buttons is visible at a time, and
                // the two branches swap them.
                viewResult.btnFullScreen.Visibility = System.Windows.Visibility.Collapsed;
                viewResult.btnNormalView.Visibility = Visibility.Visible;

            }
            else
            {
                // Restores the Auto width, which the test above uses to recognise the visible
                // state.
                home.contextPage.contextGrid.ColumnDefinitions[0].Width = new GridLength(30, GridUnitType.Auto);

                if (viewReportPage != null)
                {
                    viewReportPage.menuPanel.Visibility = Visibility.Visible;
                }

                home.contextPage.menuBorder.Visibility = Visibility.Visible;
                viewResult.btnFullScreen.Visibility = System.Windows.Visibility.Visible;
                viewResult.btnNormalView.Visibility = Visibility.Collapsed;
            }

        }

        /// <summary>
        /// Back To Reports page
        /// </summary>
        private void MetroTileItem_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Reads the main window again on each click instead of using an earlier value.
                homeWindow = Application.Current.MainWindow as Home;

                // Each report type selects item 2 in contextListBox, its own index in reportList and its own page
                // in contextFrame; types without a case just go back one page.
                switch (reportType)
                {
                    case ReportType.Usage:
                        homeWindow.contextPage.contextListBox.SelectedIndex = 2;
                        homeWindow.contextPage.newReport.reportList.SelectedIndex = 3;
                        homeWindow.contextPage.contextFrame.NavigationService.Navigate(homeWindow.contextPage.newReport);
                        homeWindow.contextPage.newReport.contextFrame.Navigate(homeWindow.contextPage.newReport.permissionReports);
                        break;
                    case ReportType.Configuration:
                        homeWindow.contextPage.contextListBox.SelectedIndex = 2;
                        homeWindow.contextPage.newReport.reportList.SelectedIndex = 4;
                        homeWindow.contextPage.contextFrame.NavigationService.Navigate(homeWindow.contextPage.newReport);
                        homeWindow.contextPage.newReport.contextFrame.Navigate(homeWindow.contextPage.newReport.configurationReports);
                        break;
                    case ReportType.Compliance:
                        homeWindow.contextPage.contextListBox.SelectedIndex = 2;
                        homeWindow.contextPage.newReport.reportList.SelectedIndex = 0;
                        homeWindow.contextPage.contextFrame.NavigationService.Navigate(homeWindow.contextPage.newReport);
                        homeWindow.contextPage.newReport.contextFrame.Navigate(homeWindow.contextPage.newReport.auditReports);
                        break;
                    case ReportType.Security:
                        homeWindow.contextPage.contextListBox.SelectedIndex = 2;
                        homeWindow.contextPage.newReport.reportList.SelectedIndex = 1;
                        homeWindow.contextPage.contextFrame.NavigationService.Navigate(homeWindow.contextPage.newReport);
                        homeWindow.contextPage.newReport.contextFrame.Navigate(homeWindow.contextPage.newReport.securityReports);
                        break;
                    case ReportType.Inventory:
                        homeWindow.contextPage.contextListBox.SelectedIndex = 2;
                        homeWindow.contextPage.newReport.reportList.SelectedIndex = 5;
                        homeWindow.contextPage.contextFrame.NavigationService.Navigate(homeWindow.contextPage.newReport);
                        homeWindow.contextPage.newReport.contextFrame.Navigate(homeWindow.contextPage.newReport.inventoryReports);
                        break;
                    case ReportType.Policy:
                        homeWindow.contextPage.contextListBox.SelectedIndex = 2;
                        homeWindow.contextPage.newReport.reportList.SelectedIndex = 2;
                        homeWindow.contextPage.contextFrame.NavigationService.Navigate(homeWindow.contextPage.newReport);
                        homeWindow.contextPage.newReport.contextFrame.Navigate(homeWindow.contextPage.newReport.policyReports);
                        break;
                    default:
                        // Report types without their own case return to the previous page in
                        // Home's context frame.
                        homeWindow.contextPage.contextFrame.NavigationService.GoBack();
                        break;
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewReports", "viewreport_KeyDown", ex.Message);
            }
        }

        private void ReportButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Asks the result page to build the report again; any exception is logged.
                viewResult.ReCreateReport();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewReports", "ReportButton_Click", ex.Message);
            }
        }


        /// <summary>
        /// Gives the results the whole window (the result page's zoom, which hides this button
        /// until it is undone).
        /// </summary>
        private void ZoomIn_Click(object sender, RoutedEventArgs e)
        {
            // All of the zoom work is done by the result page.
            viewResult.ZoomInAction();
        }

        /// <summary>
        /// Empty handler; nothing runs when it fires.
        /// </summary>
        private void viewResult_Loaded(object sender, System.Windows.Navigation.NavigationEventArgs e)
        {
        }
        #endregion
    }
}
