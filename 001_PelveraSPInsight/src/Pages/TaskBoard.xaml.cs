using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Entity;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core;
using Pelvera.Windows.Application.Logging;
using System.IO;
using System.Windows.Controls;
using System.Windows;
using System.Collections.ObjectModel;
using System.Xml.Linq;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Windows.Input;
using Pelvera.SPInsight.Core.Communication;
using Task = System.Threading.Tasks.Task;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for TaskBoard.xaml
    /// </summary>
    public partial class TaskBoard : System.Windows.Controls.Page, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    {
        /// <summary>
        /// Connection agent passed in by the creator; its connected page URL and user name decide
        /// which saved running tasks this board lists.
        /// </summary>
        ConnectAgent objConnectAgent;

        /// <summary>
        /// Builds the XAML-defined controls before storing the agent, so the named controls exist
        /// before any handler that reads them runs.
        /// </summary>
        public TaskBoard(ConnectAgent connectAgent)
        {
            this.InitializeComponent();
            objConnectAgent = connectAgent;
        }

        //To show the outstanding tasks in the current session
        public async Task LoadCurrentlyRunningTaskDetails()
        {
            try
            {
                // The loading grid is shown while the list is hidden; the two are swapped back
                // only after the list has been rebuilt without an exception, so a failure leaves
                // the loading grid visible.
                loadgrid.Visibility = System.Windows.Visibility.Visible;
                lstTaskStatus.Visibility = System.Windows.Visibility.Collapsed;

                // Path.Combine with a single argument returns the settings folder unchanged, and
                // the task file name is appended with a backslash, giving e.g.
                // settings\CurrentRunningTaskDetails.xml.
                string path = Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\CurrentRunningTaskDetails.xml";
                // The main window's shared NotifyPane collection holds the status rows that this
                // page binds to.
                Home home = Application.Current.MainWindow as Home;
                RunningTasksDetails runningTasksDetails = null;
                // The argument to CreateInstance is true only when the task file is missing and
                // false when it exists.
                if (File.Exists(path))
                {
                    runningTasksDetails = RunningTasksDetails.CreateInstance(false);
                }
                else
                {
                    runningTasksDetails = RunningTasksDetails.CreateInstance(true);
                }

                //when the toolbar button added for the first time, noticol object will be null so initialize it first
                home.NotifyPane = new ObservableCollection<NotificationStatusPane>();

                // Each saved task entry becomes one status row, but only if it belongs to the
                // current connection and user.
                if (runningTasksDetails.TasksDetailsList.Count > 0)
                {
                    foreach (var item in runningTasksDetails.TasksDetailsList.Where(m => objConnectAgent.connectedPage.Url.StartsWith(m.url) && m.userName == objConnectAgent.userName))
                    {
                        NotificationStatusPane statusPane = new NotificationStatusPane();
                        statusPane.IsMarquee = true;
                        // Every row is a marquee with its progress fixed at 100 and the same
                        // "getting ready" text, since the saved entry carries no progress value.
                        statusPane.ProgressValue = 100;
                        statusPane.ReportName = item.taskName;
                        // The saved entry stores the report type as an int, which is cast to the
                        // ReportType enum that the double-click and cancel handlers switch and
                        // match on.
                        statusPane.ReportType = (ReportType)item.reportType;
                        statusPane.ReportStatus = "Report is getting ready...";
                        statusPane.Category = item.category;
                        // TaskName keeps the entry's originalTaskName, while ReportName holds
                        // taskName, which is the value the cancel handler later matches against
                        // the saved file.
                        statusPane.TaskName = item.originalTaskName;
                        home.NotifyPane.Add(statusPane);
                    }
                }
                // The collection was assigned a few lines above, so the list is bound to the
                // freshly rebuilt rows, even when there are none.
                if (home.NotifyPane != null)
                    lstTaskStatus.DataContext = home.NotifyPane;

                loadgrid.Visibility = System.Windows.Visibility.Collapsed;
                lstTaskStatus.Visibility = System.Windows.Visibility.Visible;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Taskstatus", "LoadCurrentlyRunningTaskDetails", ex.Message);
            }
        }

        public async Task CheckRecordsCount()
        {
            // Builds a one-item placeholder list whose only row carries the "no reports" text, for
            // showing in place of real tasks.
            NoCurrentlyRunningTask mymodel = new NoCurrentlyRunningTask();
            mymodel.ReportName = "No reports are currently running";

            List<NoCurrentlyRunningTask> Tempmodel = new List<NoCurrentlyRunningTask>();
            // The UI changes run through the application dispatcher and the returned operation is
            // awaited, so controls are touched on the UI thread even if this method is called from
            // another thread.
            Tempmodel.Add(mymodel); await System.Windows.Application.Current.Dispatcher.BeginInvoke((System.Action)(() =>
            {
                lstTaskStatus.DataContext = Tempmodel;
                // Only the yes grid and loading grid are toggled here; the list's own visibility
                // is left as it was.
                yesgrid.Visibility = System.Windows.Visibility.Visible;
                loadgrid.Visibility = System.Windows.Visibility.Collapsed;

            }), null);
        }
      
        /// <summary>
        /// Opens the report behind the double-clicked row: it switches the main frame to the
        /// connection agent, makes sure the reports page exists, selects the tab for the row's
        /// report type and loads the report by its ReportName.
        /// </summary>
        private void lstTaskStatus_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                var rowEditing = lstTaskStatus.SelectedItem as NotificationStatusPane;
                Home home = Application.Current.MainWindow as Home;
                if (rowEditing != null)
                {
                    // Nothing happens when the main window has no connection agent.
                    if (home.connectAgent != null)
                    {
                        home.switcher.Navigate(home.connectAgent);
                        // A new reports page is created and navigated to only on first use;
                        // otherwise the existing page is reused and the home tab control is set to
                        // index 2.
                        if (home.connectAgent.objReports == null)
                        {
                            home.connectAgent.objReports = new NewReport(home.connectAgent.objConnection, home.connectAgent.objConnection.selectedWeb);
                            home.connectAgent.frmReports.NavigationService.Navigate(home.connectAgent.objReports);
                        }
                        else
                            home.connectAgent.tabControlHome.SelectedIndex = 2;
                        // Tab indexes per type are Audit 0, Security 1, Policy 2, Usage 3, Config
                        // 4, Migration 5 and Inventory 6; each branch creates its sub-page and
                        // navigates the reports frame only when that page is still null, then
                        // always calls LoadReport.
                        if (rowEditing.ReportType == ReportType.Security)
                        {
                            home.connectAgent.objReports.tbReports.SelectedIndex = 1;

                            if (home.connectAgent.objReports.objSecurityReports == null)
                            {
                                home.connectAgent.objReports.objSecurityReports = new SecurityReports(home.connectAgent.objReports, home.connectAgent.objReports.SelectedWeb, home.connectAgent.objReports.SPDocLibItem);
                                home.connectAgent.objReports.FrmReports.Navigate(home.connectAgent.objReports.objSecurityReports);
                            }
                            home.connectAgent.objReports.objSecurityReports.LoadReport(rowEditing.ReportName, false, null);
                        }
                        else if (rowEditing.ReportType == ReportType.Audit)
                        {
                            home.connectAgent.objReports.tbReports.SelectedIndex = 0;
                            if (home.connectAgent.objReports.objAuditReports == null)
                            {
                                home.connectAgent.objReports.objAuditReports = new AuditReports(home.connectAgent.objReports, home.connectAgent.objReports.SelectedWeb, home.connectAgent.objReports.SPDocLibItem);
                                home.connectAgent.objReports.FrmReports.Navigate(home.connectAgent.objReports.objAuditReports);
                            }
                            home.connectAgent.objReports.objAuditReports.LoadReport(rowEditing.ReportName, false, null);
                        }
                        else if (rowEditing.ReportType == ReportType.Policy)
                        {
                            home.connectAgent.objReports.tbReports.SelectedIndex = 2;
                            if (home.connectAgent.objReports.objPolicyReports == null)
                            {
                                home.connectAgent.objReports.objPolicyReports = new PolicyReports(home.connectAgent.objReports, home.connectAgent.objReports.SelectedWeb, home.connectAgent.objReports.SPDocLibItem);
                                home.connectAgent.objReports.FrmReports.Navigate(home.connectAgent.objReports.objPolicyReports);
                            }
                            home.connectAgent.objReports.objPolicyReports.LoadReport(rowEditing.ReportName, false, false,null);
                        }
                        else if (rowEditing.ReportType == ReportType.Usage)
                        {
                            home.connectAgent.objReports.tbReports.SelectedIndex = 3;
                            if (home.connectAgent.objReports.objUsageReports == null)
                            {
                                home.connectAgent.objReports.objUsageReports = new UsageReports(home.connectAgent.objReports, home.connectAgent.objReports.SelectedWeb, home.connectAgent.objReports.SPDocLibItem);
                                home.connectAgent.objReports.FrmReports.Navigate(home.connectAgent.objReports.objUsageReports);
                            }
                            home.connectAgent.objReports.objUsageReports.LoadReport(rowEditing.ReportName, false, false, NavigationType.None, null);
                        }
                        else if (rowEditing.ReportType == ReportType.Config)
                        {
                            home.connectAgent.objReports.tbReports.SelectedIndex = 4;
                            if (home.connectAgent.objReports.objConfigurationReports == null)
                            {
                                home.connectAgent.objReports.objConfigurationReports = new ConfigurationReports(home.connectAgent.objReports, home.connectAgent.objReports.SelectedWeb, home.connectAgent.objReports.SPDocLibItem);
                                home.connectAgent.objReports.FrmReports.Navigate(home.connectAgent.objReports.objConfigurationReports);
                            }
                            home.connectAgent.objReports.objConfigurationReports.LoadReport(rowEditing.ReportName, false, null);
                        }
                        else if (rowEditing.ReportType == ReportType.Inventory)
                        {
                            home.connectAgent.objReports.tbReports.SelectedIndex = 6;
                            if (home.connectAgent.objReports.objFarmInventoryReports == null)
                            {
                                // The report options grid is collapsed only when the inventory
                                // page is first created, before it is navigated to.
                                home.connectAgent.objReports.grdReportOptions.Visibility = System.Windows.Visibility.Collapsed;
                                home.connectAgent.objReports.objFarmInventoryReports = new InventoryPage(home.connectAgent.objReports, home.connectAgent.objReports.SelectedWeb, home.connectAgent.objReports.SPDocLibItem);
                                home.connectAgent.objReports.FrmReports.Navigate(home.connectAgent.objReports.objFarmInventoryReports);
                            }
                            home.connectAgent.objReports.objFarmInventoryReports.LoadReport(rowEditing.ReportName);
                        }
                        else if (rowEditing.ReportType == ReportType.Migration)
                        {
                            home.connectAgent.objReports.tbReports.SelectedIndex = 5;
                            if (home.connectAgent.objReports.objMigrationPlanningReports == null)
                            {
                                home.connectAgent.objReports.objMigrationPlanningReports = new MigrationPlanning(home.connectAgent.objReports, home.connectAgent.objReports.SelectedWeb, home.connectAgent.objReports.SPDocLibItem);
                                home.connectAgent.objReports.FrmReports.Navigate(home.connectAgent.objReports.objMigrationPlanningReports);
                            }
                            home.connectAgent.objReports.objMigrationPlanningReports.LoadReport(rowEditing.ReportName, false, null);
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBoard", "Bd_Click", ex.Message);
            }
        }
        //To get the report details when the page is loaded
        async void TaskBoard_Loaded(object sender, RoutedEventArgs e)
        {
            await LoadCurrentlyRunningTaskDetails();
        }
        //To refresh the report details
        async void btnRefresh_Click(object sender, RoutedEventArgs e)
        {
            await LoadCurrentlyRunningTaskDetails();
        }

        /// <summary>
        /// Asks the provisioning agent that serves the given URL to cancel job jobId by sending it
        /// an XML AgentMessage; any failure is only logged.
        /// </summary>
        public void SendMessage(int jobId,string Url)
        {
            try
            {
                DBConnectionString connString = new DBConnectionString();
                string connectionString = connString.GetConnectionString();
                // The message body holds a Job element, a CancelJobId with the job number and a
                // ReportCancel flag of True.
                XElement agentMessageElt = new XElement("AgentMessage",
                                       new XElement("Job", new XAttribute("Name", "")),
                                       new XElement("CancelJobId", jobId),
                                       new XElement("ReportCancel", "True"));
                // The Job element starts with an empty Name attribute, which is then set to
                // "Get-Cancel" before the document is saved.
                XElement jobElt = agentMessageElt.Elements("Job").First();
                jobElt.Attribute("Name").Value = "Get-Cancel";

                XDocument agentMessage = new XDocument();
                agentMessage.Add(agentMessageElt);

                Stream msgStream = new MemoryStream();
                // Saving leaves the stream positioned at its end, and reading it to the end keeps
                // it there.
                agentMessage.Save(msgStream);

                StreamReader sr = new StreamReader(msgStream);
                sr.ReadToEnd();
                // Rewinding to 0 lets ProcessMessage read the whole saved XML from the start
                // rather than an empty remainder.
                msgStream.Position = 0;

                Binding agentBinding = new Binding();

                string serverName = "";
                string port = "";

                var model = new SharePointContext(connectionString);
                var objPCollection = model.ProvisionSiteCollections.AsNoTracking().Where(m => m.Url.ToUpper() == Url.ToUpper() || Url.ToUpper().StartsWith(m.Url)).AsEnumerable();
                if (objPCollection.Count() > 0)
                {
                    // The agent is taken from the first matching collection through its web
                    // application and farm, using that farm's first provisioning agent.
                    var objPA = objPCollection.FirstOrDefault().WebApplication.Farm.ProvisionAgents.FirstOrDefault();
                    serverName = objPA.ServerName;
                    port = objPA.Port;
                }
                // The message is sent only when both server and port were found; otherwise it is
                // dropped without any log entry.
                if (serverName != "" && port != "")
                    agentBinding.CreateProxy(serverName, port).ProcessMessage(msgStream);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBoard", "SendMessage", ex.Message);
            }
        }

        /// <summary>
        /// Every resize of the list view recomputes its column widths.
        /// </summary>
        private void lstTaskStatus_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            lstSPContentViewColumnWidth();
        }

        private void lstSPContentViewColumnWidth()
        {
            try
            {
                //set the column widths automatically based on the listview width
                double width = lstTaskStatus.ActualWidth;
                //actual width will be 0 when the screen is getting loaded so returned without assigning the width of columns
                if (width > 0)
                {
                    // Each column gets a quarter of the list width whatever the column count, e.g.
                    // an 800 wide list gives 200 per column.
                    for (int i = 0; i < (lstTaskStatus.View as GridView).Columns.Count; i++)
                    {
                        (lstTaskStatus.View as GridView).Columns[i].Width = width / 4;
                    }
                }

            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBoard", "SetlstSPContentViewColumnWidth", ex.Message);
            }
        }

        //To cancel the selected task
        async void NotificationCloseButton_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                // The close button acts on the list's currently selected row, so with no selection
                // nothing is cancelled and the list is only reloaded.
                var statusPane = lstTaskStatus.SelectedItem as NotificationStatusPane;
                Home home = Application.Current.MainWindow as Home;
                if (statusPane != null)
                {
                    {
                        string path = Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\CurrentRunningTaskDetails.xml";
                        RunningTasksDetails runningTasksDetails = null;
                        // jobId stays 0 when the task file does not exist, which later suppresses
                        // sending the cancel message.
                        int jobId = 0;
                        if (File.Exists(path))
                        {
                            runningTasksDetails = RunningTasksDetails.CreateInstance(false);
                            // The saved entry is found by matching taskName to the row's
                            // ReportName and the stored int type to the row's enum type; it is
                            // removed and the file saved so the reload below no longer shows it.
                            var statusrow = runningTasksDetails.TasksDetailsList.Where(m => m.taskName == statusPane.ReportName && m.reportType == (int)statusPane.ReportType).FirstOrDefault();
                            jobId = statusrow.jobId;
                            runningTasksDetails.TasksDetailsList.Remove(statusrow);
                            runningTasksDetails.Save();
                        }

                        string Url = "";

                        //get the site url of the job
                        DBConnectionString connString = new DBConnectionString();
                        string connectionString = connString.GetConnectionString();

                        // The job's URL is read from the database by its uniqueId, because
                        // SendMessage needs the URL to find the agent that runs the job.
                        using (SharePointContext objSPContext = new SharePointContext(connectionString))
                        {
                            var job = objSPContext.Jobs.Where(m => m.uniqueId == jobId).FirstOrDefault();
                            Url = job.URL;
                        }
                        // A cancel message is sent only when a job number was taken from the saved
                        // entry.
                        if (jobId != 0)
                        {
                            SendMessage(jobId, Url);
                        }
                    }
                }
                // The list is rebuilt from the saved file after every click, whether or not a row
                // was selected.
                await LoadCurrentlyRunningTaskDetails();
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBoard", "NotificationCloseButton_Click", ex.Message);
            }
        }
    }
}
