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
    /// frame that hosts the category page.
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
        internal void DisplayReportDetail(string reportName, bool isScheduleSettingsNeedToApply, bool isDashBoardTask = false)
        {
            try
            {
                ListBoxItem item = reportListBox.Items.OfType<ListBoxItem>().FirstOrDefault(m => m.Content.ToString() == reportName);
                reportListBox.SelectedItem = item;
                Navigating(item, isScheduleSettingsNeedToApply, isDashBoardTask);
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

        internal void Navigating(ListBoxItem item, bool isScheduleSettingsNeedToApply, bool isDashBoardTask = false)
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
                            viewReport = new ViewReport(reportProperties, taskSettings, reportType, isScheduleSettingsNeedToApply, isDashBoardTask);
                            NavigationService.Navigate(viewReport);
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
