/*
 * Shows report entries in four list boxes and opens the chosen report in the main window's report
 * frame. Double-clicking an entry clears the selection in the other three lists, then hands the
 * item to Navigating. Navigating queues work on the UI dispatcher that adds a breadcrumb, sets the
 * report-name box and loads a ViewReport built from the item's text and the ConnectAgent's
 * connection data. Page_Loaded must run first, because it fetches the Home window that Navigating
 * writes to. Exceptions are logged by message and not rethrown.
 */
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using Pelvera.Windows.Application.Logging;
namespace Pelvera.SPInsight.Pages
{
    public partial class InventoryReports : Page
    {
        /// <summary>
        /// Last item passed to Navigating, stored even when it is null.
        /// </summary>
        ListBoxItem selectedItem;
        /// <summary>
        /// Supplies the URL, tenant manager and connection that go into every ReportProperties this
        /// page builds.
        /// </summary>
        ConnectAgent inventorySubMenu;
        /// <summary>
        /// Set in Page_Loaded; it is null until then, or if the main window is not a Home.
        /// </summary>
        Home homeWindow;
        ViewReport viewReport;
        NewReport reportItem;        
        private TaskSettings taskSettings;
        private void TrackChangesBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {                
                // Clearing the other lists keeps only one entry selected across all four lists.
                siteManagerListBox.SelectedItem = null;
                HealthReportListBox.SelectedItem = null;
                permissionReportListBox.SelectedItem = null;
                // The cast gives null when nothing is selected, and Navigating then does nothing.
                Navigating(TrackChangesBox.SelectedItem as ListBoxItem);
                
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryReports", "TrackChangesBox_MouseDoubleClick", ex.Message);
            }
        }
               
        private void UpdateBreadCrumb(string header)
        {
            var heading = header;
            // If the list is empty, Last throws, and the exception reaches Navigating's catch
            // block.
            var breadCrumb = homeWindow.breadCrumbList.Last();
            // Example: with trail [Home], opening "Sites" sets Home's Tag to "Visible" and appends
            // "Sites" as "Collapsed". Opening "Sites" again adds nothing, but the last crumb still
            // becomes "Visible".
            breadCrumb.Tag = "Visible";
            var breadCrumbModel = new BreadcrumbModel() { Title = heading, Tag = "Collapsed" };
            if (homeWindow.breadCrumbList.Where(m => m.Title == heading).FirstOrDefault() == null)
            {
                homeWindow.breadCrumbList.Add(breadCrumbModel);
            }
        }
       
        public InventoryReports(NewReport report, ConnectAgent connectAgent, TaskSettings taskSettings)
        {
            // This constructor leaves the agent and settings unset, so only the three-argument
            // constructor supports navigation.
            InitializeComponent();
            inventorySubMenu = connectAgent;
            reportItem = report;
            this.taskSettings = taskSettings;
        }

        public InventoryReports()
        {
            InitializeComponent();
        }

        internal void Navigating(ListBoxItem Item)
        {
            // The task is not awaited, so Navigating returns at once. The body runs on the UI
            // thread, and its errors are handled only by the inner try.
            Task.Run(async () =>
            {
                await this.Dispatcher.BeginInvoke(new Action(() => 
                {
                    try
                    {
                        selectedItem = Item;

                        if (selectedItem != null)
                        {
                            UpdateBreadCrumb(selectedItem.Content.ToString());
                            // The item's Content text is used as the report name, the breadcrumb
                            // title and the text-box value.
                            ReportProperties reportProperties = new ReportProperties(selectedItem.Content.ToString(), inventorySubMenu._url, inventorySubMenu._tenantManager, inventorySubMenu._connection);
                            homeWindow.ReportName.reportNameTextBox.Text = selectedItem.Content.ToString();

                            // Every list box produces the same report type here.
                            viewReport = new ViewReport(reportProperties, taskSettings, ReportType.SiteCollectionInventory);
                            homeWindow.ReportName.ReportFrame.Navigate(viewReport);                        
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryReports", "Navigating", ex.Message);
                    }
                }));
            });
        }
               
        private void HealthReportListBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                TrackChangesBox.SelectedItem = null;
                siteManagerListBox.SelectedItem = null;
                permissionReportListBox.SelectedItem = null;
                Navigating(HealthReportListBox.SelectedItem as ListBoxItem);

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryReports", "TrackChangesBox_MouseDoubleClick", ex.Message);
            }
        }

        private void siteManagerListBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                TrackChangesBox.SelectedItem = null;
                HealthReportListBox.SelectedItem = null;
                permissionReportListBox.SelectedItem = null;
                Navigating(siteManagerListBox.SelectedItem as ListBoxItem);

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryReports", "TrackChangesBox_MouseDoubleClick", ex.Message);
            }
        }

        private void permissionReportListBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                TrackChangesBox.SelectedItem = null;
                HealthReportListBox.SelectedItem = null;
                siteManagerListBox.SelectedItem = null;
                Navigating(permissionReportListBox.SelectedItem as ListBoxItem);

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryReports", "TrackChangesBox_MouseDoubleClick", ex.Message);
            }
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            // The `as` cast returns null rather than throwing if the main window is another type.
            homeWindow = Application.Current.MainWindow as Home;
        }
    }
}
