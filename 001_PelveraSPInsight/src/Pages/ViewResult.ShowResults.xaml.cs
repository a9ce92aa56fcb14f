/*
 * Switches the results page between two kinds of content: report results for task types T106 to
 * T111, and inventory snapshots for T101. ShowResults picks the path from the chosen history item,
 * or from listBoxDetails when no item is given. The report path stores resultJobId and
 * reportTaskName, then calls ReportLastRunResults. That method queues its work on a thread-pool
 * task and marshals every UI change through the Dispatcher. ViewSnapshot reads the task's settings
 * and history XML, then places a single inventory view control in layoutGrid. Each method logs
 * exception messages and does not rethrow.
 */
using System;

using System.Collections.Generic;
using System.Linq;

using Pelvera.Windows.Application.Logging;

using De.TorstenMandelkow.MetroChart;

using System.ServiceModel;
using Pelvera.SPInsight.Core;


using System.Web;

using System.Windows;
using System.Windows.Forms;
using System.Windows.Controls;

using System.Threading.Tasks;
using System.Data.SqlClient; 

using System.DirectoryServices;

using System.Data.Entity;
using System.Data.Common;
using System.Data;

using System.Xml.XPath;
using System.Xml;



using Pelvera.SPInsight.Core.Models;

using System.ServiceModel.Description;
using Microsoft.Win32;

using System.Configuration;
using System.Dynamic;


using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ViewResult.xaml
    /// </summary>
    public partial class ViewResult : Page
    {

        /// <summary>
        /// ReportLastRunResults() -this sub procedure is used for showing selected report.
        /// </summary>

        internal void ReportLastRunResults(string reportName,string TaskName, bool IsStatusTextVisible)
        {
            // Returns at once without waiting, so callers such as ShowResults finish before the
            // report is loaded or the layout changes.
            Task.Run(async () =>
            {
                try
                {
                    // Set on every call before any UI work, so it stays true even if the later
                    // steps fail.
                    MyHub.isTaskNotificationNeedsRefresh = true;
                    // Awaited so the progress label is shown and the job selector and results grid
                    // are hidden before loading starts.
                    await this.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        ProgressbarLabel.Visibility = System.Windows.Visibility.Visible;
                        jobsComboBox.Visibility = System.Windows.Visibility.Collapsed;
                        jobsLabel.Visibility = System.Windows.Visibility.Collapsed;
                        resultViewGrid.Visibility = System.Windows.Visibility.Collapsed;
                    }));

                    // Assigned on the background thread before the next Dispatcher block is
                    // queued; that block reads it.
                    currentReportName = reportName;

                    // The async lambda cast to Action runs as async void. The awaited operation
                    // completes when the lambda reaches its first unfinished await, not when it
                    // ends. Failures inside it are therefore caught only by the inner try block,
                    // never by the outer one.
                    await this.Dispatcher.BeginInvoke((Action)(async () =>
                    {
                        try
                        {
                            #region CheckApplicationStorageConnectionIsTerminated
                            /// Cheking Whether Termination string is present in config file, if exist navigate to reconnect page.
                            Home objHome = System.Windows.Application.Current.MainWindow as Home;
                            // Hidden while loading and shown again only at the end of the success
                            // branch. On the stored-profile branch or after an exception it stays
                            // hidden.
                            objHome.ConnectionBar.Visibility = System.Windows.Visibility.Collapsed;
                            // When this check fails, the else branch reads the configuration
                            // settings and sends the user to the AgentNotExits page instead of
                            // loading the report.
                            if (objHome.CheckPasswordForSql())
                            {
                            #endregion 
                                #region IsTaskNotificationNeedsRefresh&&LoadReportDetails

                                // This reads resultJobId and currentReportName, so Page_Loaded or
                                // ShowResults must set them before this method is called.
                                reportResultDetails = new ReportResultDetails(currentReportName, resultJobId, jobsComboBox, tasksComboBox, this);
                                // resultType and taskPath are set after construction and before
                                // LoadReportDetails, so the load sees them.
                                reportResultDetails.resultType = Core.ResultType.View;
                                reportResultDetails.taskPath = TaskName;
                                await reportResultDetails.LoadReportDetails();
                                #endregion

                                string ConnectionString;
                                DBConnectionString dBConnectionString = new DBConnectionString();
                                ConnectionString = dBConnectionString.GetConnectionString();
                                SharePointContext context = new SharePointContext(ConnectionString);

                                // The context is built from a fresh connection string on each
                                // call. The status labels it concerns are then shown or hidden by
                                // IsStatusTextVisible; both callers in this file pass false.
                                GetStatus(context);
                                if (IsStatusTextVisible)
                                {
                                    lblStatus.Visibility = System.Windows.Visibility.Visible;
                                    lblTaskStatus.Visibility = System.Windows.Visibility.Visible;
                                }
                                else
                                {
                                    lblStatus.Visibility = System.Windows.Visibility.Collapsed;
                                    lblTaskStatus.Visibility = System.Windows.Visibility.Collapsed;
                                }
                                #region ViewTab

                                grdNavigator.Visibility = System.Windows.Visibility.Visible;
                                TaskInfoGrid.Visibility = System.Windows.Visibility.Visible;
                                // A second column of 35 pixels appears only on the report path;
                                // ViewSnapshot sets the same column to 0.
                                TaskInfoGrid.ColumnDefinitions[1].Width = new GridLength(35);


                                ProgressbarLabel.Visibility = System.Windows.Visibility.Collapsed;

                                jobsComboBox.Visibility = System.Windows.Visibility.Visible;
                                grow.Visibility = System.Windows.Visibility.Visible;

                                selectGrid.Visibility = System.Windows.Visibility.Collapsed;
                                layoutGrid.Visibility = System.Windows.Visibility.Collapsed;
                                resultViewComboBox.Visibility = System.Windows.Visibility.Collapsed;
                                jobsLabel.Visibility = System.Windows.Visibility.Visible;
                                resultLabel.Visibility = System.Windows.Visibility.Collapsed;

                                // With zero or one job in the combo box, the label is hidden even
                                // though the combo box itself stays visible.
                                if (jobsComboBox.Items.Count <= 1)
                                    jobsLabel.Visibility = System.Windows.Visibility.Collapsed;

                                // Reports named in reportNames get a last-run area in grow: row 0,
                                // a 5-pixel separator at index 1 and a star-sized row at index 2.
                                if (reportNames.Contains(currentReportName))
                                {
                                    // Brings grow to three rows without adding extra rows on
                                    // repeated calls. With 1 row, the separator and LastRun are
                                    // inserted, giving 3. With 2 rows, only a separator goes in at
                                    // index 1, pushing the existing row to index 2. With 3 or more
                                    // rows, nothing changes.
                                    if (grow.RowDefinitions.Count <= 1)
                                    {
                                        RowDefinition rowSeperator1 = new RowDefinition();
                                        rowSeperator1.Height = new GridLength(5, GridUnitType.Pixel);

                                        RowDefinition LastRun = new RowDefinition();
                                        LastRun.Height = new GridLength(50, GridUnitType.Star);

                                        grow.RowDefinitions.Insert(1, rowSeperator1);
                                        grow.RowDefinitions.Insert(2, LastRun);
                                    }
                                    else if (grow.RowDefinitions.Count <= 2)
                                    {
                                        RowDefinition rowSeperator2 = new RowDefinition();
                                        rowSeperator2.Height = new GridLength(5, GridUnitType.Pixel);
                                        grow.RowDefinitions.Insert(1, rowSeperator2);
                                    }
                                    resultViewGrid.Visibility = System.Windows.Visibility.Visible;
                                    ViewTabHeading.Visibility = System.Windows.Visibility.Visible;
                                    prerequisteView.Visibility = System.Windows.Visibility.Visible;
                                }
                                else
                                {
                                    // Tasks not in reportNames have no last-run area, so rows after
                                    // index 0 are taken out here.
                                    if (grow.RowDefinitions.Count > 1)
                                    {
                                        // Walks from the last index down to 1, so each removal
                                        // leaves the lower indexes valid and row 0 is kept. For
                                        // example, with 3 rows it removes index 2 and then index
                                        // 1, leaving 1 row.
                                        for (int i = grow.RowDefinitions.Count - 1; i >= 0; i--)
                                        {
                                            if (i == 0)
                                                continue;
                                            else
                                                grow.RowDefinitions.RemoveAt(i);
                                        }
                                    }


                                    // For reports outside reportNames, resultViewGrid is shown
                                    // only when the trimmed name ends in "Monthly Usage" or equals
                                    // "List Item Metadata"; otherwise it stays collapsed.
                                    resultLabel.Visibility = System.Windows.Visibility.Visible;
                                    resultViewGrid.Visibility = System.Windows.Visibility.Collapsed;
                                    // The reports kept in a table per job have their rows in reportListView
                                    // (LoadGridData), so their grid shows as the filter shows it.
                                    if (currentReportName.Trim().EndsWith("Monthly Usage") || currentReportName.Trim() == "List Item Metadata")
                                        resultViewGrid.Visibility = System.Windows.Visibility.Visible;
                                    ViewTabHeading.Visibility = System.Windows.Visibility.Collapsed;
                                    prerequisteView.Visibility = System.Windows.Visibility.Collapsed;
                                }
                                #endregion

                                objHome.ConnectionBar.Visibility = System.Windows.Visibility.Visible;
                                objHome.NotificationPanel.Visibility = System.Windows.Visibility.Collapsed;
                            }
                            else
                            {   /// If the Storage is Terminated and no console applet is found , Navigate to reconnect page.
                                // The static file path is set before CreateInstance, so the
                                // settings are read from the task manager's configuration folder.
                                Pelvera.SPInsight.Core.Models.ConfigurationSettings._filePath = Pelvera.SPInsight.Core.TaskManagerBase.ConfigFolderPath;
                                Pelvera.SPInsight.Core.Models.ConfigurationSettings settings = Pelvera.SPInsight.Core.Models.ConfigurationSettings.CreateInstance(false);
                                if (settings != null)
                                {
                                    ///Creates and executes a new Agentwindow.
                                    AgentNotExits objAgent = new AgentNotExits(objHome);
                                    // The message names the SQL username from the stored settings.
                                    // Navigating the main frame replaces this page with the agent
                                    // page.
                                    objAgent.msg.Text = "Unable to establish SQL connection as the stored profile '" + settings.SourceSQL.Username + "' is not found.\nPlease create a new stored profile for SQL Server connection in Profile Manager applet.";
                                    objHome.mainFrame.Navigate(objAgent);

                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Only the exception message is logged; the stack trace is not kept.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ReportLastRunResults", ex.Message);
                        }
                    }));
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ReportLastRunResults", ex.Message);
                }
            });
        }

        /// <summary>
        /// Routes a history entry to one of the two views by TaskType. T101 goes to ViewSnapshot;
        /// T106 to T111 go to ReportLastRunResults; any other type does nothing. For example,
        /// TaskType "T107" with JobId "42" sets resultJobId to 42 and then loads the report named
        /// by ReportName.
        /// </summary>
        internal async Task ShowResults(HistoryCollectionModel selectedItem)
        {
            try
            {
                if (selectedItem != null)
                {
                    // The snapshot path is awaited. The report path cannot be, because
                    // ReportLastRunResults returns void after queuing its work.
                    if (selectedItem.TaskType == "T101")
                    {
                        await ViewSnapshot(selectedItem.TaskName, selectedItem.TaskType, Convert.ToInt32(selectedItem.JobId));
                    }
                    else if (selectedItem.TaskType == "T106" || selectedItem.TaskType == "T107" || selectedItem.TaskType == "T108" || selectedItem.TaskType == "T109" || selectedItem.TaskType == "T110" || selectedItem.TaskType == "T111")
                    {
                        // Must come before ReportLastRunResults, because the ReportResultDetails
                        // built there reads resultJobId. A non-numeric JobId throws here and is
                        // logged, and then no report is loaded.
                        this.resultJobId = Convert.ToInt32(selectedItem.JobId);
                        this.reportTaskName = selectedItem.TaskName;

                        layoutGrid.Visibility = System.Windows.Visibility.Collapsed;
                        ReportLastRunResults(selectedItem.ReportName, selectedItem.TaskName, false);
                    }

                }
                else
                {

                    // With no selected item, the values fall back to listBoxDetails. The report
                    // branch reuses reportTaskName as the report name and leaves resultJobId
                    // unchanged, so the values from the last ShowResults call are used again.
                    if (this.listBoxDetails.TaskType == "T106" || this.listBoxDetails.TaskType == "T107" || this.listBoxDetails.TaskType == "T108" || this.listBoxDetails.TaskType == "T109" || this.listBoxDetails.TaskType == "T110" || this.listBoxDetails.TaskType == "T111" || this.listBoxDetails.TaskType == "T101")
                    {
                        if (this.listBoxDetails.TaskType == "T101")
                            await ViewSnapshot(this.listBoxDetails.TaskName, this.listBoxDetails.TaskType, Convert.ToInt32(this.listBoxDetails.JobID));
                        else
                        {
                            layoutGrid.Visibility = System.Windows.Visibility.Collapsed;
                            ReportLastRunResults(this.reportTaskName, this.listBoxDetails.TaskName, false);
                        }
                    }
                }


            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ShowResults()", ex.Message);
            }
        }

        /// <summary>
        /// Has no await, so its whole body runs at once on the caller's thread.
        /// </summary>
        private async void HideSelectGrid()
        {
            selectGrid.Visibility = System.Windows.Visibility.Collapsed;
        }

        /// <summary>
        /// Shows one job of an inventory task. It builds a one-item settings list from the task
        /// settings and the job's history file, then shows that list in the inventory view control.
        /// </summary>
        internal async Task ViewSnapshot(string TaskName, string TaskType, int jobId)
        {
            try
            {
                List<InventorySettings> _settings = new List<InventorySettings>();
                // Both this lookup and the history file are keyed by task name, task type and the
                // job id as a string.
                TaskSettings _taskSettings = GetSnapShotSettings(TaskName, TaskType, jobId.ToString());

                XPathDocument doc = GetHistoryFile(TaskName, TaskType, jobId.ToString());

                XPathNavigator nav = doc.CreateNavigator();

                InventorySettings _settingstemp = new InventorySettings();
                _settingstemp.UniqueId = jobId;
                // If the history XML has no TaskHistory StartTime attribute, SelectSingleNode
                // returns null and reading Value throws. The catch block then logs it, and the
                // layout is left unchanged.
                _settingstemp.TaskStarted = Convert.ToDateTime(nav.SelectSingleNode("//TaskHistory/@StartTime").Value);
                _settingstemp.TaskName = _taskSettings.TaskName;
                _settingstemp.Scope = _taskSettings.SourceSite.Scope;
                _settingstemp.JobType = _taskSettings.TaskType;
                _settingstemp.NodeText = _taskSettings.SourceSite.URL;
                // The customization settings are stored as their string form, not as the object.
                _settingstemp.Settings = _taskSettings.InventoryCustomization.Settings.ToString();

                _settings.Add(_settingstemp);


                // This layout is the reverse of the report path: layoutGrid is shown, while grow,
                // the job selector and the status labels are hidden.
                selectGrid.Visibility = System.Windows.Visibility.Collapsed;
                layoutGrid.Visibility = System.Windows.Visibility.Visible;
                lblStatus.Visibility = System.Windows.Visibility.Collapsed;
                lblTaskStatus.Visibility = System.Windows.Visibility.Collapsed;
                grow.Visibility = System.Windows.Visibility.Collapsed;
                jobsLabel.Visibility = System.Windows.Visibility.Collapsed;
                ProgressbarLabel.Visibility = System.Windows.Visibility.Collapsed;
                jobsComboBox.Visibility = System.Windows.Visibility.Collapsed;
                grdNavigator.Visibility = System.Windows.Visibility.Visible;
                this.TaskInfoGrid.Visibility = System.Windows.Visibility.Visible;
                // Width 0 collapses the column that the report path sets to 35.
                this.TaskInfoGrid.ColumnDefinitions[1].Width = new GridLength(0);

                DBConnectionString dBConnectionString = new DBConnectionString();
                string ConnectionString = dBConnectionString.GetConnectionString();
                SharePointContext context = new SharePointContext(ConnectionString);

                GetStatus(context);

                // The control is kept across calls. An existing one gets the new settings and is
                // reloaded with LoadData, while a new one receives them through its constructor.
                if (_inventoryViewPage != null)
                {
                    _inventoryViewPage._settings = _settings;
                    _inventoryViewPage.tasksettings = _taskSettings;
                    await _inventoryViewPage.LoadData();

                }
                else
                    _inventoryViewPage = new Pelvera.SPInsight.UserControls.InventoryViewForm(_settings, _taskSettings);

                // Clearing first keeps the inventory control as the only child of layoutGrid. A
                // reused instance is taken out and inserted again.
                layoutGrid.Children.Clear();
                layoutGrid.Children.Insert(0, _inventoryViewPage);


                // Reached only after the view is in place; any exception above leaves this flag
                // unchanged.
                MyHub.SnapshotCanAdd = true;

            }
            catch (Exception ex)
            {
                // Logged under the "ShowResults()" label, so log entries from this method and from
                // ShowResults look the same.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ShowResults()", ex.Message);
            }
        }


    }
}
