using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// What the report category pages of the new-report page share (audit, security, policy,
    /// configuration, migration planning, inventory): a list of report titles; a double-click or
    /// Enter on a title, or DisplayReportDetail with a title, opens that report's ViewReport in the
    /// context page's frame, as the usage reports page does.
    /// </summary>
    public class ReportCategoryPage : Page
    {
        internal NewReport reportItem;
        internal ConnectAgent connectAgent;
        internal TaskSettings taskSettings;
        internal ViewReport viewReport;
        private readonly ReportType reportType;
        private ListBox reportListBox;

        protected ReportCategoryPage(ReportType reportType)
        {
            this.reportType = reportType;
        }

        protected ReportCategoryPage(NewReport report, ConnectAgent connectAgent, TaskSettings taskSettings, ReportType reportType)
            : this(reportType)
        {
            reportItem = report;
            this.connectAgent = connectAgent;
            this.taskSettings = taskSettings;
        }

        /// <summary>
        /// Fills the page's list with the category's report titles and wires its handlers.
        /// </summary>
        protected void BindReportList(ListBox listBox, string[] reportTitles)
        {
            reportListBox = listBox;
            foreach (string title in reportTitles)
            {
                reportListBox.Items.Add(new ListBoxItem() { Content = title });
            }
            reportListBox.MouseDoubleClick += (sender, e) => Navigating(reportListBox.SelectedItem as ListBoxItem, false);
            reportListBox.KeyDown += (sender, e) =>
            {
                if (e.Key == Key.Enter)
                    Navigating(reportListBox.SelectedItem as ListBoxItem, false);
            };
        }

        /// <summary>
        /// Selects the named report and opens it, as a double-click on it would; a title the
        /// category does not hold opens nothing.
        /// </summary>
        internal void DisplayReportDetail(string reportName, bool isScheduleSettingsNeedToApply, bool isDashBoardTask = false, string taskName = null)
        {
            try
            {
                ListBoxItem item = reportListBox.Items.OfType<ListBoxItem>().FirstOrDefault(m => m.Content.ToString() == reportName);
                reportListBox.SelectedItem = item;
                Navigating(item, isScheduleSettingsNeedToApply, isDashBoardTask, taskName);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(GetType().Name, "DisplayReportDetail", ex.Message);
            }
        }

        internal void DisplayReportDetail(string reportName)
        {
            DisplayReportDetail(reportName, false);
        }

        /// <summary>
        /// Opens the named report, as the notification and breadcrumb code (Resources/Generic)
        /// calls it.
        /// </summary>
        internal void ExecuteReport(string reportName, bool isScheduleSettingsNeedToApply, string taskName)
        {
            DisplayReportDetail(reportName, isScheduleSettingsNeedToApply, false, taskName);
        }

        internal void ExecuteReport(string reportName, bool isScheduleSettingsNeedToApply, bool isDashBoardTask, string taskName)
        {
            DisplayReportDetail(reportName, isScheduleSettingsNeedToApply, isDashBoardTask, taskName);
        }

        // The same, as the notification center, the schedule list and the dashboard call it.
        internal void LoadReportsCenter(string reportName, bool isScheduleSettingsNeedToApply, string taskName) { ExecuteReport(reportName, isScheduleSettingsNeedToApply, taskName); }
        internal void LoadReportsCenter(string reportName, bool isScheduleSettingsNeedToApply, bool isDashBoardTask, string taskName) { ExecuteReport(reportName, isScheduleSettingsNeedToApply, isDashBoardTask, taskName); }
        internal void LoadReportsCenter(string reportName) { ExecuteReport(reportName); }
        // The task board opens a running task's report under the name LoadReport.
        internal void LoadReport(string reportName, bool isScheduleSettingsNeedToApply, string taskName) { ExecuteReport(reportName, isScheduleSettingsNeedToApply, taskName); }
        internal void LoadReport(string reportName, bool isScheduleSettingsNeedToApply, bool isDashBoardTask, string taskName) { ExecuteReport(reportName, isScheduleSettingsNeedToApply, isDashBoardTask, taskName); }
        internal void LoadReport(string reportName) { ExecuteReport(reportName); }
        internal void SelectScheduleTask(string reportName, bool isScheduleSettingsNeedToApply, string taskName) { ExecuteReport(reportName, isScheduleSettingsNeedToApply, taskName); }
        internal void SelectScheduleTask(string reportName, bool isScheduleSettingsNeedToApply, bool isDashBoardTask, string taskName) { ExecuteReport(reportName, isScheduleSettingsNeedToApply, isDashBoardTask, taskName); }
        internal void SelectionChanged(string reportName, bool isScheduleSettingsNeedToApply, bool isDashBoardTask, string taskName) { ExecuteReport(reportName, isScheduleSettingsNeedToApply, isDashBoardTask, taskName); }

        internal void ExecuteReport(string reportName)
        {
            DisplayReportDetail(reportName, false);
        }

        /// <summary>
        /// The report page last opened from this category.
        /// </summary>
        internal ViewReport reportAndScheduleTask { get { return viewReport; } }

        internal void Navigating(ListBoxItem item, bool isScheduleSettingsNeedToApply, bool isDashBoardTask = false, string taskName = null)
        {
            // Page construction and navigation touch WPF objects, so they run on the dispatcher.
            Task.Run(async () =>
            {
                await this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    try
                    {
                        // A double-click on empty space leaves the selection null: nothing opens.
                        if (item != null)
                        {
                            string title = item.Content.ToString();
                            if (reportItem != null)
                                reportItem.AddBreadcrumb(title);
                            ReportProperties reportProperties = new ReportProperties(title, connectAgent._url, connectAgent.userID, connectAgent.UserName);
                            // A schedule opened for editing names its task, whose saved settings the options load.
                            reportProperties.TaskName = taskName;
                            viewReport = new ViewReport(reportProperties, taskSettings, reportType, isScheduleSettingsNeedToApply, isDashBoardTask);
                            // The report opens in the context page's frame, where a run's end looks for it.
                            Home home = Application.Current.MainWindow as Home;
                            home.reportContainer.reportTitle.Text = title;
                            home.reportContainer.reportFrame.Navigate(viewReport);
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(GetType().Name, "Navigating", ex.Message);
                    }
                }));
            });
        }
    }
}
