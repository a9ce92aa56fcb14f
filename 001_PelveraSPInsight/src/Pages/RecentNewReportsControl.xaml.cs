/*
 * Hosts a page with two tabs for one report category: a list of past runs of that category's task,
 * read from the task history, and a frame that shows the page for creating a new report. The
 * four-argument constructor stores the report, agent, task settings and category. Page_Loaded then
 * opens the recent tab when IsReport is set and the new-report tab otherwise, and the tab mouse
 * handlers switch between the two and reload. Double-clicking a past run queues navigation to a
 * ViewReport in the main window's breadcrumb frame. Both paths add entries to the main window's
 * shared breadcrumb list, and navigating the report frame to a category page trims that list back
 * to three entries.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using ErrorLog = Pelvera.Windows.Application.Logging.ErrorLog;
using System.Threading.Tasks;
namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for RecentNewReportsControl.xaml
    /// </summary>
    public partial class RecentNewReportsControl : Page
    {
        internal NewReport Report;
        internal ConnectAgent Agent;
        internal ReportType Type;
        internal TaskSettings Task;
        /// <summary>
        /// Main window whose breadcrumb list and frame this page edits. Only the four-argument
        /// constructor sets it, so with the parameterless one every breadcrumb step throws, and the
        /// surrounding catch logs it.
        /// </summary>
        internal Home home;
        /// <summary>
        /// Holds the view last opened by GetAudit; each double-click replaces it.
        /// </summary>
        internal ViewReport _ViewReport;
        /// <summary>
        /// Chooses the starting tab in Page_Loaded. It is true from the four-argument constructor
        /// and false from the parameterless one, and the tab handlers flip it.
        /// </summary>
        internal bool IsReport;
        /// <summary>
        /// The same instance is cleared and refilled on every reload rather than replaced.
        /// </summary>
        internal List<ListBoxHistoryModel> combinedList = new List<ListBoxHistoryModel>();
        public RecentNewReportsControl()
        {
            InitializeComponent();
        }
        public RecentNewReportsControl(NewReport report,ConnectAgent agent,TaskSettings taskSettings,ReportType type)
        {
            InitializeComponent();
            Report = report;
            Agent = agent;
            Task = taskSettings;
            Type = type;
            // The as cast yields null if the main window is not a Home, which leads to the same
            // null case as the parameterless constructor.
            home = System.Windows.Application.Current.MainWindow as Home;
            IsReport = true;
        }
        /// <summary>
        /// Rebuilds the recent list. It picks the breadcrumb and task-type code for the category,
        /// sorts the whole task history, keeps the rows of that task type, and binds each row's
        /// name, job id and type to the list box.
        /// </summary>
        public void LoadAllReports()
        {
            try
            {
                string TaskType ="";
                // These independent ifs pair categories with pages the same way as LoadNewReports:
                // Configuration goes with the migration planning page and Migration with the
                // configuration reports page.
                if (Type == ReportType.Configuration)
                {
                    GetBreadCrumb("Inventory", "MigrationPlanningPage");
                    TaskType = "T111";
                }
                if (Type == ReportType.Migration)
                {
                    GetBreadCrumb("Configuration Reports", "ConfigurationReportsPage");
                    TaskType = "T110";
                }
                if (Type == ReportType.Policy)
                {
                    GetBreadCrumb("Policy Reports", "PolicyReportsPage");
                    TaskType = "T109";
                }
                if (Type == ReportType.Usage)
                {
                    GetBreadCrumb("Usage Reports", "UsageReportsPage");
                    TaskType = "T108";
                }
                if (Type ==ReportType.Security)
                {
                    GetBreadCrumb("Security Reports", "SecurityReportsPage");
                    TaskType = "T107";
                }
                if (Type == ReportType.Audit)
                {
                    GetBreadCrumb("Audit Reports", "AuditReportsPage");
                    TaskType = "T106";
                }
                TaskManagerBase history = null;
                DataTable dt = null;
                history = new TaskManagerBase();
                dt = history.TaskHistoryTable;
                dt.DefaultView.Sort = "StartTime desc";
                // ToTable copies the sorted view into a new table whose rows are stored in
                // StartTime descending order.
                dt = dt.DefaultView.ToTable();
                try
                {
                  // CopyToDataTable throws when no row matches, so an empty result lands in the
                  // catch below, which shows the no-reports label instead of filling the list.
                  dt = dt.Select("TaskType='" + TaskType + "'").CopyToDataTable();
                }
                catch (Exception ex)
                {
                    dt = null;
                    lblRecentReports.Visibility = Visibility.Visible;
                    lblRecentReports.Content = "No Recent Reports ...";
                }
                if(dt!=null)
                {
                    // Resetting ItemsSource before refilling the same list makes the later
                    // assignment a real change, so the ListBox rebuilds; List<T> raises no change
                    // notifications of its own.
                    RecentReportsBox.ItemsSource = null;
                    combinedList.Clear();
                    foreach (DataRow row in dt.Rows)
                    {
                        string taskname = row["TaskName"].ToString();
                        string jobID = row["JobId"].ToString();
                        string tasktype = row["TaskType"].ToString();
                        combinedList.Add(new ListBoxHistoryModel() { TaskName = taskname, JobID = jobID,TaskType=tasktype});

                    }
                    RecentReportsBox.ItemsSource = combinedList;
                    RecentReportsBox.Visibility = Visibility.Visible;
                }
                   
            }
            catch (Exception ex)
            {
                // Only the message is logged, and the list is left as it was.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RecentNewReportsControl", "LoadAllReports", ex.Message);
            }
        }
        /// <summary>
        /// Adds a collapsed breadcrumb for the category page unless one with the same title already
        /// exists, so repeated loads do not duplicate it. Because the match is by title alone, an
        /// existing entry keeps its old page name.
        /// </summary>
        private void GetBreadCrumb(string pageTitle, string pageName)
        {
            //set breadcrumb settings
            string Title = pageTitle;
            BreadcrumbModel model = new BreadcrumbModel { Title = Title, Name = pageName, Tag = "Collapsed" };
            var existingModel = home.breadCrumbList.Where(m => m.Title == Title).FirstOrDefault();
            if (existingModel == null)
                home.breadCrumbList.Add(model);
        }
        /// <summary>
        /// Drops the breadcrumbs of the five named report categories except selectedNodeName.
        /// Entries with other titles, such as Inventory, are kept.
        /// </summary>
        private void RemoveBreadCrumb(string selectedNodeName)
        {
           
            //remove breadcrumb settings
            foreach (var PageTitle in new List<string> { "Audit Reports", "Security Reports", "Usage Reports", "Policy Reports", "Configuration Reports" })
            {
                if (PageTitle != selectedNodeName)
                {
                    var existingModel = home.breadCrumbList.Where(m => m.Title == PageTitle).FirstOrDefault();
                    if (existingModel != null)
                        home.breadCrumbList.Remove(existingModel);
                }
            }
        }
        /// <summary>
        /// Switches to the recent tab: it shows that panel, hides the label, and gives the active
        /// header normal weight and the other thin weight. The history is reloaded on every click.
        /// </summary>
        private void RecentReports_MouseDown(object sender, MouseButtonEventArgs e)
        {
            RecentReportsPanel.Visibility = Visibility.Visible;
            NewReportsPanel.Visibility = Visibility.Collapsed;
            lblRecentReports.Visibility = Visibility.Collapsed;
            IsReport = true;
            BrushConverter converter = new BrushConverter();
            RecentReports.Foreground =(Brush) converter.ConvertFromString("#2b579a");
            RecentReports.FontWeight = FontWeights.Normal;
            NewReports.FontWeight = FontWeights.Thin;
            NewReports.Foreground = (Brush)converter.ConvertFromString("#9CA098");
            LoadAllReports();
        }

        /// <summary>
        /// Mirrors the recent-tab handler. A fresh category page is created on every click, so
        /// earlier page state in the frame is not reused.
        /// </summary>
        private void NewReports_MouseDown(object sender, MouseButtonEventArgs e)
        {
            RecentReportsPanel.Visibility = Visibility.Collapsed;
            NewReportsPanel.Visibility = Visibility.Visible;
            lblRecentReports.Visibility = Visibility.Collapsed;
            IsReport = false;
           
            BrushConverter converter = new BrushConverter();
            NewReports.Foreground = (Brush)converter.ConvertFromString("#2b579a");
            NewReports.FontWeight = FontWeights.Normal;
            RecentReports.FontWeight = FontWeights.Thin;
            RecentReports.Foreground = (Brush)converter.ConvertFromString("#9CA098");
            LoadNewReports();

        }
        /// <summary>
        /// Creates the new-report page for the category from the shared report, agent and task
        /// settings and shows it in ReportFrame. That navigation raises ReportFrame_Navigating,
        /// which trims the breadcrumbs. A category that matches no branch leaves the frame
        /// unchanged.
        /// </summary>
        public void LoadNewReports()
        {
            try
            {
                if (Type == ReportType.Configuration)
                {
                    MigrationPlanning migrationplanningReports = new MigrationPlanning(Report, Agent, Task);
                    ReportFrame.Navigate(migrationplanningReports);
                }
                if (Type == ReportType.Migration)
                {
                    ConfigurationReports configurationreports = new ConfigurationReports(Report, Agent, Task);
                    ReportFrame.Navigate(configurationreports);
                }
                if (Type == ReportType.Policy)
                {
                    PolicyReports policyReports = new PolicyReports(Report, Agent, Task);
                    ReportFrame.Navigate(policyReports);
                }
                if (Type == ReportType.Usage)
                {
                    UsageReports usageReports = new UsageReports(Report, Agent, Task);
                    ReportFrame.Navigate(usageReports);
                }
                if (Type == ReportType.Security)
                {
                    SecurityReports securityReports = new SecurityReports(Report, Agent, Task);
                    ReportFrame.Navigate(securityReports);
                }
                if (Type == ReportType.Audit)
                {
                    AuditReports auditReports = new AuditReports(Report, Agent, Task);
                    ReportFrame.Navigate(auditReports);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RecentNewReportsControl", "LoadNewReports", ex.Message);
            }
        }
        /// <summary>
        /// Starts with everything hidden and then opens the tab chosen by IsReport. Since this runs
        /// whenever Loaded fires, coming back to the page reloads the current tab.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            RecentReportsPanel.Visibility = Visibility.Collapsed;
            NewReportsPanel.Visibility = Visibility.Collapsed;
            lblRecentReports.Visibility = Visibility.Collapsed;
            if (IsReport)
            {
                RecentReportsPanel.Visibility = Visibility.Visible;
                NewReportsPanel.Visibility = Visibility.Collapsed;
                LoadAllReports();
            }
            else
            {
                RecentReportsPanel.Visibility = Visibility.Collapsed;
                NewReportsPanel.Visibility = Visibility.Visible;
                LoadNewReports();
            }
        }
       
        private void RecentReportsBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // SelectedItem is null when nothing is selected. GetAudit then fails inside its
                // queued action and logs there, not in this catch.
                var selectedItem = RecentReportsBox.SelectedItem as ListBoxHistoryModel;
                GetAudit(selectedItem);
                
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RecentNewReportsControl", "RecentReportsBox_MouseDoubleClick", ex.Message);
            }
        }

        /// <summary>
        /// Marks the current last breadcrumb Visible and appends a collapsed one for the opened
        /// report if no entry has that title. The last entry is marked even when nothing is added.
        /// Last throws on an empty list, which the caller's catch logs.
        /// </summary>
        private void SetBreadCrumb(string pageTitle)
        {
            //set breadcrumb settings
            string Title = pageTitle;

            var existingModel = home.breadCrumbList.Last();
            {
                existingModel.Tag = "Visible";
            }
            BreadcrumbModel model = new BreadcrumbModel { Title = Title, Tag = "Collapsed" };

            var isDefaultModel = home.breadCrumbList.Where(m => m.Title == Title).FirstOrDefault();
            if (isDefaultModel == null)
                home.breadCrumbList.Add(model);
        }
        private void GetAudit(ListBoxHistoryModel model)
        {
            // Task.Run followed by BeginInvoke queues the work back onto the UI thread. It
            // therefore runs after the double-click handler returns, and its exceptions reach only
            // the catch inside it.
            System.Threading.Tasks.Task.Run(async () =>
            {
                await Dispatcher.BeginInvoke(new Action(() =>
                {
                    try
                    {
                        SetBreadCrumb(model.TaskName);
                        // Combines the task name with the agent's name as typed in its text box,
                        // its port and its user name.
                        ReportProperties properties = new ReportProperties(model.TaskName, Agent.txtAgentName.Text, Agent.AgentPort, Agent.UserName);
                        home.breadCrumb.breadCrumbName.Text = model.TaskName;
                        // The view is opened with the category this page was built for.
                        _ViewReport = new ViewReport(properties, Task, Type);
                        // The view opens in the main window's breadcrumb frame, not in
                        // ReportFrame, so ReportFrame_Navigating does not trim the list for it.
                        home.breadCrumb.viewReportFrame.Navigate(_ViewReport);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("RecentNewReportsControl", "Navigating", ex.Message);
                    }
                }));
            });
        }
        private void ReportFrame_Navigating(object sender, System.Windows.Navigation.NavigatingCancelEventArgs e)
        {
            try
            {
                // Only navigation to one of these category or inventory pages trims the breadcrumb
                // trail; any other content leaves the trail as it is.
                if (e.Content is AuditReports || e.Content is SecurityReports || e.Content is UsageReports || e.Content is InventoryReports || e.Content is InventoryPage || e.Content is PolicyReports || e.Content is ConfigurationReports || e.Content is MigrationPlanning)
                {
                    if (home.breadCrumbList.Count >= 3)
                    {
                        // The i--, i++ step leaves i at 3, so each pass removes index 3 until
                        // three entries remain. With five entries it removes twice, going from 5
                        // to 4 to 3, then stops; with exactly three it does nothing.
                        for (int i = 3; i < home.breadCrumbList.Count; i--, i++)
                        {
                            home.breadCrumbList.RemoveAt(i);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RecentNewReportsControl", "ReportFrame_Navigating", ex.Message);
            }
        }
    }
}
