/*
 * Decides what the report result page shows when it loads, and starts a report run again on
 * request. Page_Loaded reads ReportItem, rpType, resultJobId and reportViewState, and then does
 * one of three things: it loads a stored snapshot, it rearranges buttons and panels, or it hands
 * the work to LastRunTask or HistoryOfReportTask on the thread pool. If there is no ReportItem but
 * listBoxDetails is set, it shows the results instead. ReGenerateReport copies the report settings
 * into reportGenerator and looks up the provisioning agent for the report URL in the database. It
 * then saves the task, starts the external job process and registers it with taskRuntimeMonitor.
 * Both methods log exceptions and do not rethrow them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.Utilities;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Pages;
using Microsoft.Win32;
using System.Data;
using System.Web;
using System.IO;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using System.Security;
using System.ServiceModel;
using Pelvera.Windows.Application.Logging;
using System.Security.Permissions;
using System.Diagnostics;
using Pelvera.Windows.Management;



namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ViewResult.xaml
    /// </summary>
    public partial class ViewResult : Page
    {
        /// <summary>
        /// Handles the Loaded event of the Page control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.RoutedEventArgs"/> instance containing the event data.</param>
        public async void Page_Loaded(object sender, RoutedEventArgs e)
        {
            // Exceptions anywhere in the load are logged under "Page_Loaded" and swallowed.
            // Because the method is async void, one raised after an await also ends up in this
            // catch instead of reaching the caller.
            try
            {
                // The busy indicator is cleared first, before any branch runs.
                this.IsIndicatorBusy = false;
                // The "as" cast gives null rather than throwing when the main window is not a
                // Home, so ownerHome can be null here.
                this.ownerHome = (Application.Current.MainWindow as Home);
                if (this.ReportItem != null)
                {
                    this.ReportName = this.ReportItem.Name;
                    
                    // The first branch handles only the LastRunReport report type with a nonzero
                    // job id. Every other combination goes to the else branch further down.
                    if (this.rpType == ReportType.LastRunReport && this.resultJobId != 0)
                    {
                        if (this.reportViewState == ReportState.HistoryOfReport)
                        {
                            // "T101" is passed as the task type string, and resultJobId is
                            // converted to int for ViewSnapshot.
                            await this.ViewSnapshot(this.ReportItem.Name, "T101", Convert.ToInt32(this.resultJobId));
                        }
                        else if (this.reportViewState == ReportState.StatusReport)
                        {
                            // Path.Combine with a single argument returns that path unchanged, so
                            // the file name is joined to the settings folder by plain string
                            // concatenation.
                            string currentruntaskpath = Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\CurrentRunningTaskDetails.xml";
                            RunningTasksDetails obj = null;
                            // The flag passed to CreateInstance depends only on whether the file
                            // exists: false when it is present, true when it is absent.
                            if (File.Exists(currentruntaskpath))
                                obj = RunningTasksDetails.CreateInstance(false);
                            else
                                obj = RunningTasksDetails.CreateInstance(true);

                            // A null instance falls through to loading the snapshot, the same as
                            // an empty task list.
                            if (obj != null)
                            {
                                // The task runner keeps only the running tasks in this list.
                                List<RunningTasksDetails.RunningTasksDetailsClass> tasks = obj.TasksDetailsList.ToList();
                                // Any entry at all switches the page to the waiting layout,
                                // whatever task it belongs to. For example, with one entry the
                                // grid, log, previous-run and generate buttons and the options
                                // panel are collapsed, and only the filter report button is shown.
                                // With zero entries the snapshot for the job is loaded instead.
                                if (tasks.Count > 0)
                                {
                                    txtBlkLastRunReport.Visibility = Visibility.Collapsed;
                                    btnDashboard.Visibility = Visibility.Collapsed;
                                    this.btnNewReport.Click += new RoutedEventHandler(btnNewReport_Click);
                                    repGrid.Visibility = Visibility.Collapsed;
                                    btnViewLog.Visibility = Visibility.Collapsed;
                                    btnPreviousReport.Visibility = Visibility.Collapsed;
                                    btnViewFilterReport.Visibility = Visibility.Visible;
                                    btnResportGenerate.Visibility = Visibility.Collapsed;
                                    reportOptionsPanel.Visibility = Visibility.Collapsed;
                                }
                                else
                                {
                                    await this.ViewSnapshot(this.ReportItem.Name, "T101", Convert.ToInt32(this.resultJobId));
                                }
                            }
                            else
                            {
                                await this.ViewSnapshot(this.ReportItem.Name, "T101", Convert.ToInt32(this.resultJobId));
                            }
                        }
                        else if (this.reportViewState == ReportState.NewReport)
                        {
                            // In the new-report layout btnDashboard is collapsed and then made
                            // visible, but the checkbox test below decides its final state.
                            txtBlkLastRunReport.Visibility = Visibility.Collapsed;
                            btnDashboard.Visibility = Visibility.Collapsed;
                            this.btnNewReport.Click += new RoutedEventHandler(btnNewReport_Click);
                            repGrid.Visibility = Visibility.Collapsed;
                            btnViewLog.Visibility = Visibility.Collapsed;
                            btnPreviousReport.Visibility = Visibility.Collapsed;
                            btnDashboard.Visibility = Visibility.Visible;
                            btnViewFilterReport.Visibility = Visibility.Collapsed;
                            btnResportGenerate.Visibility = Visibility.Collapsed;
                            generateExportsPanel.Visibility = Visibility.Collapsed;

                            // The options panel and the dashboard button are shown in turn:
                            // checked shows the panel and hides the button, unchecked does the
                            // reverse. IsChecked.Value throws when the checkbox state is null, and
                            // the catch below logs that.
                            if (this.viewDesign.reportOptions.chkReportOptions.IsChecked.Value)
                            {
                                reportOptionsPanel.Visibility = Visibility.Visible;
                                btnDashboard.Visibility = Visibility.Collapsed;
                            }
                            else
                            {
                                reportOptionsPanel.Visibility = Visibility.Collapsed;
                                btnDashboard.Visibility = Visibility.Visible;
                            }
                        }
                    }
                    else
                    {
                        // A nonzero job id overrides the stored state. For example, with rpType
                        // Usage and resultJobId 42, the state becomes LastRunReport and
                        // LastRunTask runs.
                        if (this.resultJobId != 0)
                            this.reportViewState = ReportState.LastRunReport;

                        if (this.reportViewState == ReportState.LastRunReport)
						{
							// Task.Run queues the work on the thread pool, and the returned task
							// is not awaited. Page_Loaded therefore goes straight on to trimming
							// the grid and creating the filter dialog.
							Task.Run(LastRunTask);
						}
                        else if (this.reportViewState == ReportState.HistoryOfReport)
						{
							Task.Run(HistoryOfReportTask);
						}
                        else if (this.reportViewState == ReportState.NewReport)
                        {
                            // This matches the first new-report layout, except that
                            // generateExportsPanel is left as it is and no click handler is
                            // attached.
                            btnViewLog.Visibility = Visibility.Collapsed;
                            btnPreviousReport.Visibility = Visibility.Collapsed;
                            btnDashboard.Visibility = Visibility.Visible;
                            txtBlkLastRunReport.Visibility = Visibility.Collapsed;
                            btnResportGenerate.Visibility = Visibility.Collapsed;
                            btnViewFilterReport.Visibility = Visibility.Collapsed;
                            reportOptionsPanel.Visibility = Visibility.Collapsed;
                            if (this.viewDesign.reportOptions.chkReportOptions.IsChecked.Value)
                            {
                                reportOptionsPanel.Visibility = Visibility.Visible;
                                btnDashboard.Visibility = Visibility.Collapsed;
                            }
                            else
                            {
                                reportOptionsPanel.Visibility = Visibility.Collapsed;
                                btnDashboard.Visibility = Visibility.Visible;
                            }
                        }
                    }
                }
                else if (this.listBoxDetails != null)
                {
                    // Opened from a history entry: the run it names is shown.
                    await this.ShowResults(null);
                }
                // Rows are removed from the last index down to 1, so removing one does not shift
                // the indices still to be visited, and row 0 always remains. For example, with
                // four rows, indices 3, 2 and 1 are removed and one row is left.
                if (this.repGrid.RowDefinitions.Count > 1)
                {
                    for (int i = this.repGrid.RowDefinitions.Count - 1; i >= 0; i--)
                    {
                        if (i != 0)
                            this.repGrid.RowDefinitions.RemoveAt(i);
                    }
                }
                // A new FilterWindow is built on every load, after the chosen branch has finished,
                // and receives this page.
                this.filterDialog = new FilterWindow(this);

            }
            catch (Exception ex)
            {
                // Only the exception message is written to the log.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "Page_Loaded", ex.Message);
            }
        }

        /// <summary>
        /// Shows the last run of the report (the job in resultJobId), with its status.
        /// </summary>
        private Task LastRunTask()
        {
            // Runs synchronously on the thread pool and passes true. HistoryOfReportTask makes the
            // same call with false. Both use currentReportName and ReportItem.TaskName.
            ReportLastRunResults(this.currentReportName, this.ReportItem.TaskName, true);
            return Task.CompletedTask;
        }

        /// <summary>
        /// Shows an earlier run of the report (the job in resultJobId).
        /// </summary>
        private Task HistoryOfReportTask()
        {
            // Differs from LastRunTask only in the false flag.
            ReportLastRunResults(this.currentReportName, this.ReportItem.TaskName, false);
            return Task.CompletedTask;
        }

        /// <summary>
        /// Regenerates the report.
        /// </summary>
        private async Task ReGenerateReport()
        {
            // Failures in the database lookup, the agent access or the save are all logged under
            // "ReGenerateReport".
            try
            {
                // Awaiting the dispatcher operation waits until the UI thread has processed the
                // queued action before the method continues.
                await Dispatcher.BeginInvoke(new Action(() =>
                {
                   
                }));
                string reportName = this.ReportName;
                // When reportOptions is null, the category and task type are left unchanged.
                if (this.viewDesign.reportOptions != null)
                {
                    // Web-instance reports are tested before rpType, so they take precedence. For
                    // example, a Security report whose name is in WebInstanceReports gets the
                    // category "WebInstance" and "T108", not "T107". "User Visits" always gets
                    // "T106".
                    if ((this.viewDesign.reportOptions.WebInstanceReports.Contains(reportName) || this.ReportName == "User Visits"))
                    {
                        this.ReportItem.Category = "WebInstance";
                        if (this.ReportName == "User Visits")
                            this.reportGenerator.TaskType = "T106"; //task type of user visits..
                        else
                            this.reportGenerator.TaskType = "T108";
                    }
                    else if (this.rpType == Core.Models.ReportType.Usage)
                    {
                        this.ReportItem.Category = "Usage";
                        this.reportGenerator.TaskType = "T108";
                    }
                    else if (this.rpType == Core.Models.ReportType.Security)
                    {
                        this.ReportItem.Category = "Security";
                        this.reportGenerator.TaskType = "T107";
                    }
                    else if (this.rpType == Core.Models.ReportType.Configuration)
                    {
                        this.ReportItem.Category = "Configuration";
                        this.reportGenerator.TaskType = "T110";
                    }
                    else if (this.rpType == Core.Models.ReportType.Compliance)
                    {
                        this.ReportItem.Category = "Audit & Compliance";
                        this.reportGenerator.TaskType = "T106";
                    }
                    else if (this.rpType == Core.Models.ReportType.Policy)
                    {
                        this.ReportItem.Category = "Policy";
                        this.reportGenerator.TaskType = "T109";
                    }
                    else if (this.rpType == Core.Models.ReportType.MigrationPlanning)
                    {
                        this.ReportItem.Category = "MigrationPlanning";
                        this.reportGenerator.TaskType = "T111";
                    }
                }

                // Each call builds its own connection string and database context.
                DBConnectionString dbString = new DBConnectionString();
                string strCon = dbString.GetConnectionString();
                SharePointContext ctxDB = new SharePointContext(strCon);
                // The report URL is used both as the site collection URL and as the site URL.
                this.reportGenerator.SourceSite.SiteCollectionURL = this.ReportItem.Url;
                this.reportGenerator.SourceSite.URL = this.ReportItem.Url;
                this.reportGenerator.ReportInfo.ReportdateRange = this.ReportItem.DateRange;
                this.reportGenerator.ReportInfo.reportDays = this.ReportItem.Days;
                this.reportGenerator.ReportInfo.reportEndDate = this.ReportItem.EndDate;
                this.reportGenerator.ReportInfo.reportName = this.ReportName;
                this.reportGenerator.ReportInfo.reportScope = this.ReportItem.Scope;
                this.reportGenerator.ReportInfo.reportStartDate = this.ReportItem.StartDate;
                this.reportGenerator.ReportInfo.reportURL = this.ReportItem.Url;
                this.reportGenerator.ReportInfo.reportHasDateRange = this.ReportItem.HasDateRange;
                this.reportGenerator.ReportInfo.reportuserId = this.ReportItem.UserId;
                this.reportGenerator.ReportInfo.reportUserName = this.ReportItem.UserName;
                this.reportGenerator.ReportInfo.reportCategory = this.ReportItem.Category;
                this.reportGenerator.ReportInfo.reportADScope = this.ReportItem.reportADScope;
                this.reportGenerator.ReportInfo.reportADUserNames = this.ReportItem.reportADUsers;
                this.reportGenerator.ReportInfo.ADServerName = this.ReportItem.ADServerName;
                this.reportGenerator.ReportInfo.ListTemplates = this.ReportItem.ListTemplates;
                this.reportGenerator.ReportInfo.IsLastVisitedDateNeeded = this.ReportItem.isLastVisitedDateNeeded;

                // The URL is copied into a local so the query below uses a single value.
                string url = this.reportGenerator.ReportInfo.reportURL;
                // A row matches when its Url equals the report URL once both are upper-cased, or
                // when the upper-cased report URL starts with the row's Url. This lets a report on
                // a site below a stored site collection URL find that row too.
                var provisionSites = ctxDB.ProvisionSiteCollections.AsNoTracking().Where(m => m.Url.ToUpper() == url.ToUpper() || url.ToUpper().StartsWith(m.Url)).AsEnumerable();
                // With no match, nothing is saved or started, and the method ends without logging
                // anything.
                if (provisionSites.Count() > 0)
                {
                    // The agent is the first provision agent of the farm behind the web
                    // application of the first matching site collection.
                    ProvisionAgent agents = provisionSites.FirstOrDefault().WebApplication.Farm.ProvisionAgents.FirstOrDefault();
                    
                    this.reportGenerator.SourceAgent.AgentName = agents.ServerName;
                    this.reportGenerator.SourceAgent.AgentPortNumber = agents.Port;

                    this.reportGenerator.TaskName = this.ReportName;
                    // Customization is turned off and the settings are set to "Full" for every
                    // report run started here.
                    this.reportGenerator.InventoryCustomization.ApplyCustomization = false;
                    this.reportGenerator.InventoryCustomization.Settings = "Full";
                    this.reportGenerator.SourceTaskName = this.reportGenerator.TaskName;

                    // The task is saved before the job process is started with the task name as
                    // its argument.
                    this.reportGenerator.Save();
                    // RunTaskNow is a static on TaskManagerBase. It is set just before the check
                    // below, so that block runs here.
                    TaskManagerBase.RunTaskNow = true;

                    if (TaskManagerBase.RunTaskNow == true)
                    {
                        try
                        {
                            Process p = new Process();
                            p.EnableRaisingEvents = true;
                            // Raising events is enabled on the line above so that the Exited
                            // handler of the task monitor runs when the job process ends.
                            p.Exited += new EventHandler(this.taskRuntimeMonitor.TaskRunnerProcess_Exited);
                            // The job executable is taken from the application's startup folder.
                            p.StartInfo.FileName = System.Windows.Forms.Application.StartupPath + "\\DockitSPMgrJob.exe";
                            string arg2 = "/noprompt";
                            // Double quotes inside the task name are escaped with a backslash, the
                            // name is wrapped in quotes, and "/noprompt" follows it, ending with
                            // one more quote. For example, the name Site "A" produces "Site \"A\""
                            // /noprompt". A null name becomes an empty quoted string.
                            p.StartInfo.Arguments = "\"" + (this.reportGenerator.TaskName ?? string.Empty).Replace("\"", "\\\"") + "\" " + arg2 + "\"";
                            p.StartInfo.Verb = "Open";
                            p.Start();

                            // The process is registered with the task monitor after Start, so the
                            // running list only holds a process that has already started.
                            this.taskRuntimeMonitor.AddTaskToRunningList(this.reportGenerator.TaskName, p);
                        }
                        catch (Exception ae)
                        {
                            // Launch failures are logged here, and the method still goes on to the
                            // dispatcher await below.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ReGenerateReport", ae.Message);
                        }
                    }
                    await this.Dispatcher.BeginInvoke(new Action(() =>
                    {
                    }));
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ReGenerateReport", ex.Message);
            }
        }

		/// <summary>
		/// Views the result screens.
		/// </summary>
		private async Task VieswResultScreens()
		{
			// Waits for FindListViewItem to run with the last-run text block.
			await this.FindListViewItem(this.txtBlkLastRunReport);
		}
    }

}
