/*
 * Shows the result of a report collection task in a WPF page, opened for a new or scheduled run,
 * from a history list entry, or from the schedule job manager. Each constructor calls
 * InitializeComponent and AttachEventHandlers first, then stores only the state its caller has:
 * report properties, design page and task settings with a fresh task runner, or the history page
 * and chosen run, from which the report type and job id are derived. Many internal properties are
 * just other names over the same few fields and controls, so other pages and windows read and
 * write this page's state through whichever name they use. Helpers load a run's saved settings and
 * history file from the task history folder, turn a job's start time into a "Last synced" label,
 * switch the result area between full and normal size in the main window, and highlight search
 * text inside the result's visual tree.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using Pelvera.SPInsight.Common;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports;
using Pelvera.SPInsight.Core.Models.ViewModels.UsageReports;
using Pelvera.SPInsight.Core.ProcessManagement;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.Utilities;
using System.Data;
using System.Linq;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ViewResult.xaml
    /// </summary>
    public partial class ViewResult : Page
    {
        #region "Declaration & Initialization"

        #region Fields

        /// <summary>
        /// Created as a TaskRunnerCore only by the two constructors that take report properties,
        /// and its event source is kept in the next field; on pages opened from history or the
        /// schedule job manager both stay null.
        /// </summary>
        private ITaskRunner taskRunner;
        private TaskRunnerStatusUpdateEventSource TaskRunnerEventSource;
        internal Home ownerHome;
        /// <summary>
        /// The job whose result is shown: set from the jobID argument or parsed from the history
        /// entry's JobID, and also read and written under the jobId and loadReportFlag names.
        /// </summary>
        internal int resultJobId;
        private ViewReport viewDesign;
        /// <summary>
        /// The report's properties; ReportItem, QueryDetails, rp, virtualReportModel and
        /// liveCompareSettings all return this same field, so replacing it changes what each of
        /// those names returns.
        /// </summary>
        internal Core.Models.ReportProperties objModelReportProperties;
        internal ReportState reportViewState;
        internal Regex regExp;
        private ReportResultDetails reportResultDetails;
        internal ReportType rpType;
        /// <summary>
        /// The history page this one was opened from, null otherwise; ZoomOutAction checks it to
        /// decide whether the header row comes back, and every HistorySelection reads its list's
        /// selected item.
        /// </summary>
        internal HistoryDetails FromMyDashboard;
        internal Core.Models.TaskSettings objTaskSettings;
        internal InventoryViewForm _inventoryViewPage;
        internal ListBoxHistoryModel listBoxDetails;
        internal int tempFlag;
        private FilterWindow filterDialog;
        internal bool isSnapshot;
        internal ManageScheduleJobs manageScheduleJobs;
        internal bool lastrunflag;
        private int jobIdFlag;
        private int resultCount;
        // The report's title; the task's name is reportTaskName, kept apart from it.
        internal string currentReportName = "";
        internal string taskType = "";
        internal CommonFunctions commonFunctions = new CommonFunctions();
        private string searchText = "";
        internal string[] reportNames = new string[] { "Disabled Users in AD", "Deleted Users in AD", "Limited Access Permissions", "Content Type Utilization", "Taxonomy Terms Utilization" };
        private TaskRuntimeMonitor taskRuntimeMonitor = new TaskRuntimeMonitor();
        internal string lastJobId = "";
        internal string sourceName = "";
        internal string sourceType = "";
        /// <summary>
        /// Another name over currentReportName, as are ReportName, reportid and Report below;
        /// setting any of them renames the report for all of them.
        /// </summary>
        internal string reportTitle { get { return currentReportName; } set { currentReportName = value; } }
        internal bool isFirstLoad = true;
        private int pageNumber = 1;
        private string filterText = "";
        private DBConnectionString resultConnectionString = new DBConnectionString();
        internal string resultFilePath = "";
        private int currentPage = 1;
        private double zoomLevel = 100d;

        // Paging of the result table: the first row id of the job, the number of rows, the number
        // of the first row shown, the number of pages and the rows per page. selectedTable is the
        // table shown (a report table or FilterTempTable), tableName the report table behind it.
        internal int firstRowId;
        internal int totalRows;
        internal int firstShownRow = 1;
        internal double totalPages;
        internal int rowsPerPage = 500;
        internal int shownRecordCount;
        internal string tableName = "";
        internal string selectedTable = "";
        // The text of a page box before a paste, and whether that paste is still to be checked.
        private string pageTextBeforePaste = "";
        private bool pastePending;
        // The filter: whether its window may open (cleared while it is open), whether the window
        // and its page are reused, and what the filter page hands back.
        internal bool canOpenFilter = true;
        internal bool isBackClick;
        internal string ColumnNames = "";
        internal string SelectColumns = "";
        internal string FilterQuery = "";
        internal bool IsFilterApplied;
        internal int FilteredRecordCount;
        internal string reportTaskName = "";
        internal bool IsIndicatorBusy;

        // The names the report options page and the filter use for the report name, the state
        // and the report type of this page.
        internal string ReportName { get { return currentReportName; } set { currentReportName = value; } }
        internal Core.Models.ReportProperties ReportItem { get { return objModelReportProperties; } }
        internal Core.Models.TaskSettings reportGenerator { get { return objTaskSettings; } }
        internal ReportState currentReportState { get { return reportViewState; } set { reportViewState = value; } }
        internal ReportType currentReportType { get { return rpType; } set { rpType = value; } }
        internal GridView ReportGridView { get { return reportListView.View as GridView; } }

        // The names the export, mail and publish windows use for the report's properties, the
        // task name kept beside them, the SQL of the filtered view, the grid holding an
        // inventory view, the number of records and the report category.
        internal Core.Models.ReportProperties QueryDetails { get { return objModelReportProperties; } }
        internal Core.Models.ReportProperties rp { get { return objModelReportProperties; } }
        internal Core.Models.ReportProperties virtualReportModel { get { return objModelReportProperties; } }
        internal Core.Models.ReportProperties liveCompareSettings { get { return objModelReportProperties; } }
        internal string reviewTaskName { get { return reportTaskName; } }
        internal string TaskName { get { return reportTaskName; } }
        internal string _TaskName { get { return reportTaskName; } }
        internal string filterName { get { return reportTaskName; } }
        internal string QueryToExportData { get { return FilterQuery; } }
        internal string reportQuery { get { return FilterQuery; } }
        /// <summary>
        /// Both names return the grid that hosts an inventory view, not the result list itself.
        /// </summary>
        internal Grid resultContainer { get { return inventoryViewHost; } }
        internal Grid pageMain { get { return inventoryViewHost; } }
        internal int pageNumberRange { get { return shownRecordCount; } }
        internal ReportType ReportCategory { get { return rpType; } }
        internal ReportType reportType { get { return rpType; } set { rpType = value; } }
        internal string VmrlSelection { get { return FilterQuery; } }

        /// <summary>
        /// The run picked in the history list this page was opened from, under the names the
        /// export, mail and publish windows reach it by.
        /// </summary>
        internal class HistorySelection
        {
            private readonly HistoryDetails history;

            internal HistorySelection(HistoryDetails history)
            {
                this.history = history;
            }

            internal HistorySelection sidepanel { get { return this; } }
            internal HistorySelection ddlFilterTask { get { return this; } }
            internal HistorySelection objTadpui { get { return this; } }
            internal HistorySelection view { get { return this; } }

            /// <summary>
            /// With no history page the result is null; otherwise it is the history list's selected
            /// item, or null when that item is not a ListBoxHistoryModel.
            /// </summary>
            internal ListBoxHistoryModel selectedItem
            {
                get { return history == null ? null : history.historyBox.SelectedItem as ListBoxHistoryModel; }
            }
        }

        /// <summary>
        /// Each read builds a new HistorySelection over FromMyDashboard, so the selected item is
        /// read from the history list at the moment of use, not when this page was opened.
        /// </summary>
        internal HistorySelection SelectedReport { get { return new HistorySelection(FromMyDashboard); } }
        internal HistorySelection exportOptions { get { return new HistorySelection(FromMyDashboard); } }
        internal HistorySelection TargetUser { get { return new HistorySelection(FromMyDashboard); } }
        internal HistorySelection taskList { get { return new HistorySelection(FromMyDashboard); } }

        // The names the schedule and history pages use for the title, the heading, the page's
        // grid, the title bar and the task shown.
        internal TextBlock txtName { get { return PageTitle; } }
        internal TextBlock taskName { get { return PageTitle; } }
        internal TextBlock txtislandHeader { get { return ViewTabHeading; } }
        internal TextBlock title { get { return ViewTabHeading; } }
        internal Grid layoutRoot { get { return mainGrid; } }
        internal Grid resultGrid { get { return mainGrid; } }
        internal Grid gridRoot { get { return dob; } }
        internal string reportid { get { return currentReportName; } set { currentReportName = value; } }

        // The names the hub uses for the job, the task settings, the running panel, the progress
        // text and the command buttons it hides while the report runs.
        internal int jobId { get { return resultJobId; } set { resultJobId = value; } }
        internal Core.Models.TaskSettings ReportInfoModel { get { return objTaskSettings; } }
        internal Grid CancelReportGrid { get { return reportRunningGrid; } }
        internal Button CancelButton { get { return btnCancelReport; } }
        internal TextBlock ReportResultTextBlock { get { return reportProgressText; } }
        internal Button FilterNavigatorButton { get { return btnFilter; } }
        internal Button ReloadButton { get { return btnRegenerateReport; } }

        // The names the web application scope dialog uses when it resets this page for a new
        // report (the same reset the report options page makes under its own names).
        internal int loadReportFlag { get { return resultJobId; } set { resultJobId = value; } }
        internal string Report { get { return currentReportName; } set { currentReportName = value; } }
        internal ReportType Actions { get { return rpType; } set { rpType = value; } }
        internal ReportState reportState { get { return reportViewState; } set { reportViewState = value; } }
        internal UIElement resultPanel { get { return reportListView; } }
        internal UIElement progressPanel { get { return dpd; } }
        internal UIElement exportButton { get { return doh; } }
        internal UIElement saveButton { get { return dob; } }
        internal UIElement filterPanel { get { return pEJ2aZ; } }
        internal TextBlock progressTextBlock { get { return reportProgressText; } }
        internal UIElement noDataTextBlock { get { return dos; } }
        internal UIElement errorPanel { get { return btnCancelReport; } }

        #endregion Fields

        #region Paging

        /// <summary>
        /// Reads the dependency property through its text form and parses it, so a stored value
        /// whose text is not a whole number throws FormatException here.
        /// </summary>
        public int PageIndex
        {
            get { return int.Parse(this.GetValue(PageIndexProperty).ToString()); }
            set { this.SetValue(PageIndexProperty, value); }
        }

        public int NumberOfPages
        {
            get { return int.Parse(this.GetValue(NumberOfPagesProperty).ToString()); }
            set { this.SetValue(NumberOfPagesProperty, value); }
        }

        /// <summary>
        /// Subscribers are attached to the NextPageClick routed event on this page, so they run
        /// when that event is raised on this page or routed through it.
        /// </summary>
        public event RoutedEventHandler NextPage
        {
            add { this.AddHandler(NextPageClick, value); }
            remove { this.RemoveHandler(NextPageClick, value); }
        }

        #endregion Paging

        #region Constructor

        // This constructor has been used to rebind the Schedule Job (ExistingJob) name.
        public ViewResult(ManageScheduleJobs scheduleJobs)
        {
            InitializeComponent();
            AttachEventHandlers();
            // No report properties, task settings or task runner are set here; only the schedule
            // job manager is kept, which is enough for ZoomOutAction to show the header row.
            this.manageScheduleJobs = scheduleJobs;
        }

        /// <summary>
        /// This constructor is used for New report collection task.
        /// </summary>
        public ViewResult(Core.Models.ReportProperties reportProperties, ViewReport viewReport, Core.Models.TaskSettings taskSettings, ReportType reportType)
        {
            InitializeComponent();
            AttachEventHandlers();
            this.objModelReportProperties = reportProperties;
            this.viewDesign = viewReport;
            this.rpType = reportType;
            this.objTaskSettings = taskSettings;
            // Each page for a new run gets its own runner, and the event source taken from it is
            // kept beside it.
            this.taskRunner = new TaskRunnerCore();
            this.TaskRunnerEventSource = this.taskRunner.TaskRunnerEventSource;
            // The row named rowRunning starts collapsed for a page built here.
            rowRunning.Visibility = System.Windows.Visibility.Collapsed;
        }


        public ViewResult(HistoryDetails historyDetails)
        {
            InitializeComponent();
            AttachEventHandlers();
            this.FromMyDashboard = historyDetails;
        }

        /// <summary>
        /// Constructor with Parameter. This constructor is used for existing schedule task collection.
        /// </summary>
        public ViewResult(Core.Models.ReportProperties reportProperties, ViewReport viewReport, Core.Models.TaskSettings taskSettings, ReportType reportType, int jobID)
        {
            InitializeComponent();
            AttachEventHandlers();
            this.objModelReportProperties = reportProperties;
            this.viewDesign = viewReport;
            this.rpType = reportType;
            this.objTaskSettings = taskSettings;
            // The same setup as for a new run, plus the job id of the existing scheduled job.
            this.resultJobId = jobID;
            this.taskRunner = new TaskRunnerCore();
            this.TaskRunnerEventSource = this.taskRunner.TaskRunnerEventSource;
            rowRunning.Visibility = System.Windows.Visibility.Collapsed;
        }

        public ViewResult(HistoryDetails historyDetails, ListBoxHistoryModel model)
        {
            InitializeComponent();
            AttachEventHandlers();
            this.FromMyDashboard = historyDetails;
            this.listBoxDetails = model;
            this.reportTaskName = this.listBoxDetails.TaskName;
            // Each listed task type code sets its matching report type; any other code leaves
            // rpType at its default value.
            if (this.listBoxDetails.TaskType == "T111")
                this.rpType = ReportType.CollectUserProperty;
            else if (this.listBoxDetails.TaskType == "T110")
                this.rpType = ReportType.CollectTaxonomyTermUtilization;
            else if (this.listBoxDetails.TaskType == "T109")
                this.rpType = ReportType.CollectContentTypeUtilization;
            else if (this.listBoxDetails.TaskType == "T108")
                this.rpType = ReportType.CollectSiteAssets;
            else if (this.listBoxDetails.TaskType == "T107")
                this.rpType = ReportType.CollectPeopleAndGroups;
            else if (this.listBoxDetails.TaskType == "T106")
                this.rpType = ReportType.CollectStructure;
            // Convert.ToInt32 turns a null JobID into 0 and throws on text that is not a whole
            // number, in which case the page is not built.
            this.resultJobId = Convert.ToInt32(this.listBoxDetails.JobID);
        }

        /// <summary>
        /// Loads the settings saved with one run of a task: TaskHistoryBase gives the run's history
        /// folder, its settings subfolder under TaskHistoryFolderPath is searched for the task's
        /// settings file, and that file is deserialized into a TaskSettings. For a history folder
        /// path H the folder searched is TaskHistoryFolderPath\H\settings.
        /// </summary>
        public TaskSettings GetSnapShotSettings(string taskName, string taskType, string jobId)
        {
            TaskSettings finaltask = null;
            var settingsFile = Pelvera.SPInsight.Core.TaskManagerBase.TaskHistoryFolderPath;
            var taskHistoryBase = new TaskHistoryBase(taskName, taskType);
            string historyFolderPath = taskHistoryBase.GetHistoryPath(taskName, taskType,jobId);
            settingsFile = settingsFile + "\\" + historyFolderPath + "\\" + "settings";
            var fileName = TaskBase.GetTaskSettingsFile(taskName, settingsFile);
            finaltask = Pelvera.SPInsight.Core.XmlSerializationManager<TaskSettings>.Deserialize(fileName);
            // Read is called only after TaskSettingsPath points at the run's settings folder; a
            // null result skips both steps and is returned as null.
            if (finaltask != null)
            {
                finaltask.TaskSettingsPath = settingsFile;
                finaltask.Read();
            }
            return finaltask;
        }

        /// <summary>
        /// Opens TaskHistory.xml in the same run folder whose settings subfolder
        /// GetSnapShotSettings reads; XPathDocument reads the whole file in its constructor, so a
        /// missing file or malformed XML throws to the caller, as nothing here catches it.
        /// </summary>
        public System.Xml.XPath.XPathDocument GetHistoryFile(string taskName, string taskType, string jobId)
        {
            System.Xml.XPath.XPathDocument tasksHistoryFile;
            var taskHistoryBase = new TaskHistoryBase(taskName, taskType);
            string historyFolderPath = taskHistoryBase.GetHistoryPath(taskName, taskType, jobId);
            string resultFolder = TaskManagerBase.TaskHistoryFolderPath + "\\" + historyFolderPath + "\\" + "TaskHistory.xml";
            tasksHistoryFile = new System.Xml.XPath.XPathDocument(resultFolder);

            return tasksHistoryFile;
        }
        #endregion Constructor

        public void CompareItemReportDetails()
        {
            var first = resultsListView.Items[0];
            var second = resultsListView.Items[1];
        }

        public void GetStatus(SharePointContext context)
        {
            try
            {
                // Takes the start time of the job matching both the task name and this page's job
                // id; ordering by uniqueId before FirstOrDefault keeps the highest id if several
                // match. With no match the result is null, reading Value throws, and the catch
                // below logs it and leaves the label unchanged.
                var jobstarted = context.Jobs.Where(m => m.JobName == this.reportTaskName && m.uniqueId == this.resultJobId).OrderByDescending(m => m.uniqueId).Select(m => m.JobStarted).FirstOrDefault();
                TimeSpan topDiff = DateTime.Now.Subtract(jobstarted.Value);
                // Example: a job started 2 hours 5 minutes ago gives 125.0 minutes, which
                // GetTimeStamp turns into "Last synced 2 hours ago".
                dynamic minutesDiff = topDiff.TotalMinutes;
                dynamic timestamp = GetTimeStamp(minutesDiff);
                timeLableBox.Text = timestamp;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "GetStatus", ex.Message);
            }
        }

        /// <summary>
        /// Turns elapsed minutes into a "Last synced" phrase. The minutes are rounded to an int,
        /// then integer division picks the unit: under 60 is minutes, under 1440 (a day) hours,
        /// under 43200 (30 days, counted as a month) days, under 518400 (twelve such months,
        /// counted as a year) months, else years. These ranges cover every int, so label is never
        /// left empty and the final null is returned only after an exception, such as
        /// Convert.ToInt32 overflowing on NaN or a very large value.
        /// </summary>
        public string GetTimeStamp(double minute)
        {
            try
            {
                string label = string.Empty;
                // Convert.ToInt32 rounds to the nearest integer with halves to even, so 59.6
                // minutes becomes 60 and reads "Last synced 1 hour ago".
                int min = Convert.ToInt32(minute);
                if ((min / 60) < 1)
                {
                    label = "Minutes";
                }
                else if ((min / 60) >= 1 && (min / 1440) < 1)
                {
                    label = "Hours";
                }
                else if ((min / 1440) >= 1 && (min / 43200) < 1)
                {
                    label = "Days";
                }
                else if ((min / 43200) >= 1 && (min / 518400) < 1)
                {
                    label = "Months";
                }
                else if ((min / 518400) >= 1)
                {
                    label = "Years";
                }

                switch (label)
                {
                    case "Minutes":
                        // Only 2 to 59 minutes show a count; 0, 1 and any negative value, as from
                        // a start time later than now, all read "few seconds ago".
                        if (min > 1)
                        {
                            string minutes = "Last synced " + min + " minutes ago";
                            return minutes;
                        }
                        else
                        {
                            string minutes = "Last synced few seconds ago";
                            return minutes;
                        }

                    case "Hours":
                        {
                            // min / 60 is already integer division, so the count is truncated: 119
                            // minutes gives 1 hour.
                            int hour = Convert.ToInt32(min / 60);
                            if (hour > 1)
                            {
                                string hours = "Last synced " + hour + " hours ago";
                                return hours;
                            }
                            else
                            {

                                string hours = "Last synced " + hour + " hour ago";
                                return hours;
                            }
                        }

                    case "Days":
                        {
                            // The same truncation applies: 2879 minutes, just under two days,
                            // gives 1 day.
                            int day = Convert.ToInt32(min / 1440);
                            if (day > 1)
                            {
                                string days = "Last synced " + day + " days ago";
                                return days;
                            }
                            else
                            {
                                string days = "Last synced " + day + " day ago";
                                return days;
                            }
                        }
                    case "Months":
                        {
                            // A month is counted as 43200 minutes, so 86399 minutes gives 1 month
                            // and 86400 gives 2.
                            int month = Convert.ToInt32(min / 43200);
                            if (month > 1)
                            {
                                string months = "Last synced " + month + " months ago";
                                return months;
                            }
                            else
                            {
                                string months = "Last synced " + month + " month ago";
                                return months;
                            }
                        }

                    case "Years":
                        {
                            // A year is counted as 518400 minutes, so 1,100,000 minutes divides to
                            // 2 and reads "Last synced 2 years ago".
                            int year = Convert.ToInt32(min / 518400);
                            if (year > 1)
                            {
                                string years = "Last synced " + year + " years ago";
                                return years; ;
                            }
                            else
                            {
                                string years = "Last synced " + year + " year ago";
                                return years;
                            }
                        }
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "GetTimeStamp", ex.Message);
            }
            return null;
        }

        #endregion "Declaration & Initialization"

        #region "Event Handlers"

        private void regenerateButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
            // An expired evaluation, or none at all, replaces the main frame's content with the
            // AgentNotExits page and returns before anything is regenerated.
            if (Product.IsEvalPeriodExpired || Product.EvalType == EvalTypeEnum.None)
            {
                    Home home = System.Windows.Application.Current.MainWindow as Home;
                    AgentNotExits Agents = new AgentNotExits(home);
                    // The message and the purchase element are set before navigating, so the page
                    // is shown already filled in.
                    Agents.txt5.Text = "Your evaluation period has expired. For purchase please visit";
                    Agents.purchaseHealthDash.Visibility = Visibility.Visible;
                    home.mainFrame.Navigate(Agents);
                    return;
            }

            // The report properties and type are read again from the design page, so a
            // regeneration uses what is set there now and not what this page was built with.
            this.objModelReportProperties = this.viewDesign._reportProperties;
            this.rpType = this.viewDesign.reportType;

            this.ReGenerateReport();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "regenrateButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Clicking zoomOutView calls ZoomInAction, which gives the result more room; zoomInView
        /// does the reverse through ZoomOutAction.
        /// </summary>
        private void zoomOutView_Click(object sender, RoutedEventArgs e)
        {
            this.ZoomInAction();
        }

        /// <summary>
        /// Gives the result the most room: hides the main window's menu border, collapses the first
        /// column of its context grid and this page's first row, hides the design page's ZoomIn
        /// control when there is one, and swaps which zoom button is visible. Any exception, such
        /// as the main window not being a Home, is logged and the layout stays as far as it got.
        /// </summary>
        internal void ZoomInAction()
        {
            try
            {

            Home home = System.Windows.Application.Current.MainWindow as Home;
            home.contextPage.menuBorder.Visibility = Visibility.Collapsed;
            home.contextPage.contextGrid.ColumnDefinitions[0].Width = new GridLength(0);
            if (this.viewDesign != null)
                this.viewDesign.ZoomIn.Visibility = Visibility.Collapsed;
                // Not guarded by the if above: the first row collapses whether or not a design
                // page is attached.
                mainGrid.RowDefinitions[0].Height = new GridLength(0);
            zoomOutView.Visibility = Visibility.Collapsed;
            zoomInView.Visibility = Visibility.Visible;
                gridzoomout.Visibility = Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ZoomInAction", ex.Message);
            }
        }
        /// <summary>
        /// Click event of Zoom out button
        /// </summary>
        /// <param name="sender">sender object</param>
        /// <param name="e">Routed event arguments</param>
        private void zoomInView_Click(object sender, RoutedEventArgs e)
        {
            ZoomOutAction();
        }

        /// <summary>
        /// Undoes ZoomInAction: the context grid's first column is sized to its content again, the
        /// design page's ZoomIn control and the menu border come back, and the zoom buttons swap
        /// back.
        /// </summary>
        internal void ZoomOutAction()
        {
            try { 
                Home home = System.Windows.Application.Current.MainWindow as Home;
            ColumnDefinition colMaincol = new ColumnDefinition();

            colMaincol.Width = new GridLength(100, GridUnitType.Auto);
                // An Auto length sizes the column to its content, so the first column returns to
                // the width its content needs.
                home.contextPage.contextGrid.ColumnDefinitions[0].Width = new GridLength(30, GridUnitType.Auto);
                RowDefinition MaincolRow = new RowDefinition();
            MaincolRow.Height = new GridLength(30);
            if (this.viewDesign != null)
                this.viewDesign.ZoomIn.Visibility = Visibility.Visible;
            home.contextPage.menuBorder.Visibility = Visibility.Visible;
                // Only pages opened from history or the schedule job manager get their header row
                // and gridzoomout back; a page for a new or scheduled run keeps the row at zero
                // height.
                if (this.FromMyDashboard != null || this.manageScheduleJobs!=null)
                {
                    mainGrid.RowDefinitions[0].Height = new GridLength(30, GridUnitType.Auto);
                    gridzoomout.Visibility = Visibility.Visible;
                }
                else
                {
                    mainGrid.RowDefinitions[0].Height =new GridLength(0);
                    gridzoomout.Visibility = Visibility.Collapsed;
                }

            zoomOutView.Visibility = Visibility.Visible;
                zoomInView.Visibility = Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ZoomOutAction", ex.Message);
            }
        }

        public void SearchListView()
        {
            try
            {
                foreach (var item in resultsListView.Items)
                {
                    var dm = item as Pelvera.SPInsight.Core.Models.ViewModels.UsageReports.ReportPageHitsView;

                    PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(Pelvera.SPInsight.Core.Models.ViewModels.UsageReports.ReportPageHitsView));

                    foreach (PropertyDescriptor descriptor in properties)
                    {
                        var property = descriptor.GetValue(dm);
                        
                        var container = resultsListView.ItemContainerGenerator.ContainerFromItem(item);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "SearchListView", ex.Message);
            }
        }

        /// <summary>
        /// Highlights each case-insensitive occurrence of the search box text in a TextBlock, or
        /// walks the visual children of any other element to reach the TextBlocks inside it. Every
        /// TextBlock's inlines are rebuilt from its plain Text, so earlier highlights are replaced,
        /// and an empty search box restores plain text.
        /// </summary>
        private void MarkText(object obj)
        {
            try
            {
                if (obj != null)
                {
                    if (obj is TextBlock)
                    {
                        // Regex.Escape makes the search text match literally, so "a.b" matches
                        // only "a.b"; the parentheses form a capture group, and that group is what
                        // makes Split keep the matched parts in its result. The regex is rebuilt
                        // for each TextBlock from the current search text.
                        regExp = new Regex("(" + Regex.Escape(searchBox.Text) + ")", RegexOptions.IgnoreCase);
                        var Item = obj as TextBlock;
                        //find match portion in findtextblock
                        if (searchBox.Text.Length == 0)
                        {
                            // Text is read before Inlines.Clear because clearing the inlines also
                            // empties Text.
                            var s = Item.Text;
                            Item.Inlines.Clear();
                            Item.Inlines.Add(s);
                        }
                        else
                        {
                            //spilit sentence into words to check search word in a sentence
                            var temp = regExp.Split(Item.Text);
                            // For Text "Site Owners" and search "own", Split gives "Site ", "Own"
                            // and "ers"; only "Own" matches below and gets the yellow background,
                            // and the parts are added back in order, so the visible text stays the
                            // same.
                            Item.Inlines.Clear();
                            //check search word and string match if string match highlight search in desired color
                            foreach (string searchedText in temp)
                            {
                                // A failure on one part is logged and the parts after it are still
                                // added.
                                try
                                {
                                    // An empty part, which Split yields when a match starts or
                                    // ends the text, fails Match and is added as plain text.
                                    if (regExp.Match(searchedText).Success)
                                    {
                                        Run run = new Run(searchedText);
                                        run.Background = new SolidColorBrush(Color.FromRgb(255, 255, 0));
                                        run.Foreground = Brushes.Black;
                                        Item.Inlines.Add(run);
                                    }
                                    else
                                    {
                                        Item.Inlines.Add(searchedText);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "HighlightText", ex.Message);
                                }
                            }
                        }
                    }
                    else
                    {
                        var item = obj as DependencyObject;
                        for (int i = 0; i < VisualTreeHelper.GetChildrenCount(item); i++)
                        {
                            // Each child is tried on its own, so an error in one branch is logged
                            // and its siblings are still searched.
                            try
                            {
                                MarkText(VisualTreeHelper.GetChild(item, i));
                            }
                            catch (Exception ex)
                            {

                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "HighlightText", ex.Message);
                            }
                        }
                    }
                }
            }

            catch (Exception ex)
            {

                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "HighlightText", ex.Message);
            }
        }

        #endregion "Event Handlers"

    }
}
