/*
 * Lets the user find a report by typing into the search box owned by the new-report page, then
 * opens the chosen report in the main window's context frame. The constructor attaches this
 * control's handlers to that shared box. Typing, Return and the search button each rebuild the
 * result list from the report dictionary, and the text length decides whether the results or the
 * category grid are shown. Double-click or Return on a result sorts the name into one of six
 * category arrays, rewrites the main window's breadcrumbs and navigates to a new report view.
 * Clear and Escape run as thread-pool tasks that await dispatcher calls in turn to empty the box,
 * hide the clear button and restore the category grid.
 */
using System;
using System.Linq;
using System.IO;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Input;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Data;
using System.Threading.Tasks;
using System.Security.Cryptography;
using System.Windows.Controls;
using System.Windows.Resources;
using System.Windows.Shapes;
using System.Windows.Automation;
using System.Windows.Automation.Peers;
using System.Windows.Forms.Integration;
using Microsoft.Win32;
using System.Windows.Threading;
using Pelvera.SharePoint.ObjectModel;
using Pelvera.SPInsight.Pages;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Models;
using Pelvera.SPInsight.UserControls;
using IOPath = System.IO.Path;
using System.Resources;
using Microsoft.SharePoint.Client;
using Pelvera.Windows.Application.Logging;
namespace Pelvera.SPInsight.Pages {
    /// <summary>
    /// Interaction logic for reportsearchoption.xaml
    /// </summary>
    public partial class reportSearchoption : UserControl {
        /// <summary>
        /// Supplies the site URL, user ID and user name that are passed into each opened report's
        /// properties.
        /// </summary>
        private ConnectAgent connectAgent;
        /// <summary>
        /// Holds the report names and their column lists that FindReport searches. It is created
        /// once for each instance of this control.
        /// </summary>
        private ReportDictionary reportDictionary;
        /// <summary>
        /// The main window, taken from Application.Current.MainWindow. Its breadcrumb list and
        /// context page are changed whenever a report opens.
        /// </summary>
        private Home homeWindow;
        private NewReport newReportPage;
        private ViewReport viewReport;
        /// <summary>
        /// The search box and its buttons belong to the new-report page, not to this control's
        /// markup, so events raised on that page drive this control.
        /// </summary>
        private SearchControl searchControl;
        private Pelvera.SPInsight.Core.Models.TaskSettings currentTaskSettings;
        /// <summary>
        /// The category arrays are used only by OpenReport to choose a report type. A name falls
        /// into the first array, in OpenReport's order (audit, security, usage, configuration,
        /// policy, inventory), that holds it with the same exact, case-sensitive spelling.
        /// </summary>
        string[] policyReports = new string[] { "Regional Settings", "Resource Throttling Settings", "SharePoint Designer Settings - Site Collection Level", "SharePoint Designer Settings - Web Application Level", "Blocked File Types", "Self Service Site Management", "Site Collection Quotas and Locks", "Web Application Use Confirmation and Deletion" };

        string[] configurationReports = new string[] { "Alternate Access Mappings", "Alternate Access Mappings - External Resource", "Data Retrieval Settings", "List General Settings", "List Templates", "Managed Paths", "Site Collection Workflow Templates", "Site Columns", "Site Content Types", "Site Settings", "Site Templates", "Site Workflows", "Web Application E-Mail Settings", "Web Application General Settings", "Web Parts", "Search Application Managed Properties", "Search Application Crawled Properties", "SEO Properties" };

        string[] usageReports = {"Content Alerts", "Content Databases","Content Type Utilization", "File Types", "Inactive Users", "Invited Users - Feature Status", "List Activity", "List Columns", "List Hits",
    "List Hits - Monthly Usage", "List Item Metadata", "List Item Summary", "List Summary", "List Views", "List Visits", "List Workflow Settings", "List Workflow Status", "Managed Metadata Collection", "Page Hits", "Page Hits - Monthly Usage", "Page Visits",
    "Publishing Pages and Layouts", "Recycle Bin Summary", "Site Activity", "Site Collection Summary", "Site Hits Summary", "Site Hits Summary - Monthly Usage", "Site Summary", "Site Usage Summary", "Site Visitors", "Site Visitors - Monthly Usage", "Stale Documents", "Stale Lists", "Stale Sites",
    "Taxonomy Terms Utilization", "Version History", "Web Application Summary", "Web Pages", "Web Parts Utilization"};

        string[] inventoryReports = new string[] { "List Inventory", "List Item Inventory", "Site Collection Inventory", "Site Inventory" };
        string[] securityReports = new string[] { "Authentication Providers", "Deleted Users in AD", "Disabled Users in AD", "Effective Permissions of Lists", "Effective Permissions of List Items", "Effective Permissions of Users", "Lists with Empty Permission", "List Items with Empty Permission", "Sites with Empty Permission", "Inheritance Broken but no changes to Permission", "Limited Access Permissions", "List Folders Security", "List Item Security", "List Permissions", "Site Collection Administrators", "Site Group Settings", "Site Permission Levels", "Site Permissions", "Site Security", "Lists with Unique Permissions", "List Items with Unique Permissions", "Sites with Unique Permissions", "Inaccessible Objects" };

        /// <summary>
        /// Names in this array map to ReportType.UserugeReport, which UpdateBreadcrumb labels as
        /// audit reports.
        /// </summary>
        string[] auditReports = new string[] { "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Copied Items", "Audit Custom Events", "Audit Deleted Lists", "Audit Deleted Sites", "Audit Group Member Changes", "Audit Item Actions", "Audit Log Trimming", "Audit Page Visits", "Audit Permission Changes", "Audit Permission Level Changes", "Audit Profile Changed", "Audit Renamed Items", "Audit Restored Items", "Audit Search", "Audit Settings Changes", "Audit Visited Items", "Checked Out Documents (Library Only)", "Farm Features", "Last Deleted Items", "Last Modified Items", "Newly Added Items", "Sandboxed Solutions", "Site Collection Features", "Site Features", "Web Application Features", "Web Application User Permissions", "User Visits" };


        public reportSearchoption(ConnectAgent agent, Pelvera.SPInsight.Core.Models.TaskSettings taskSettings, NewReport newReport) {
            InitializeComponent();
            reportDictionary = new ReportDictionary();
            newReportPage = newReport;
            searchControl = newReport.searchControl;
            // Each handler is attached to an event on the shared search control. That control
            // holds a reference to this instance through these subscriptions, so the handlers keep
            // firing for as long as the search control raises events.
            searchControl.clearButton.Click += new System.Windows.RoutedEventHandler(closeButton_Click);
            searchControl.searchTextBox.KeyDown += new System.Windows.Input.KeyEventHandler(TheField_KeyDown);
            searchControl.searchButton.Click += new System.Windows.RoutedEventHandler(SearchButton_Click);
            searchControl.searchTextBox.FocusableChanged += new System.Windows.DependencyPropertyChangedEventHandler(TheField_FocusChanged);
            searchControl.searchTextBox.SelectionChanged += new System.Windows.RoutedEventHandler(TheField_SelectionChanged);
            searchControl.searchTextBox.TextChanged += new System.Windows.Controls.TextChangedEventHandler(TheField_TextChanged);
            connectAgent = agent;
            currentTaskSettings = taskSettings;
            // The "as" cast gives null when the main window is not a Home. In that case the
            // breadcrumb and context-page steps in OpenReport throw, and the exception is logged
            // there.
            homeWindow = Application.Current.MainWindow as Home;           
        }

        /// <summary>
        /// Rebuilds the result list from scratch on every call, so matches from an earlier query
        /// never remain. When the box is empty, the list is left empty.
        /// </summary>
        private void FindReport() {
            try {
                searchedOption.Items.Clear();

                if (!string.IsNullOrEmpty(searchControl.searchTextBox.Text)) {
                    foreach (KeyValuePair<string, List<string>> item1 in reportDictionary._reportandColumns) {
                        // The key is matched as a case-insensitive substring. The column list is
                        // tested with List.Contains, which needs an element equal to the whole
                        // lowercased query. Example: the query "Site" matches the key "Site
                        // Features" through "site", but it matches a column only if the list holds
                        // exactly "site".
                        if (item1.Key.ToLowerInvariant().Contains(searchControl.searchTextBox.Text.ToLowerInvariant()) || item1.Value.Contains(searchControl.searchTextBox.Text.ToLowerInvariant())) {
                            searchedOption.Items.Add(item1.Key);
                        }
                    }
                }               
            } catch (Exception ex) {
                // Only the exception message is logged. The list keeps whatever items were added
                // before the failure.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("reportsearchoption", "FindReport", ex.Message);

            }
        }
        private void SearchButton_Click(object a, RoutedEventArgs e) {
            try {
                FindReport();
                // Moving focus to the result list lets the arrow keys and Return
                // (searchedOption_KeyDown) pick a result right after a search.
                searchedOption.Focus();
            } catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("reportsearchoption", "SearchButton_Click", ex.Message);

            }
        }
        private void TheField_FocusChanged(object a, DependencyPropertyChangedEventArgs e) {
            try {
                // Reacts to a change of the Focusable property, not to keyboard focus. Whenever
                // the box becomes non-focusable, the clear button is hidden.
                if (searchControl.searchTextBox.Focusable == false) {
                    searchControl.clearButton.Visibility = Visibility.Collapsed;
                }
            } catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("reportSearchoption", "TheField_FocusChanged", ex.Message);

            }
        }
        
        private void TheField_KeyDown(object a, KeyEventArgs e) {
            try {
                if (e.Key == System.Windows.Input.Key.Return) {
                    FindReport();
                } else if (e.Key == System.Windows.Input.Key.Escape) {
                    // Escape work runs as a thread-pool task. Each await waits for its dispatcher
                    // operation to finish, so the box is cleared before the clear button is hidden
                    // and before the category grid comes back.
                    Task.Run(async () => {
                        await searchControl.searchTextBox.Dispatcher.BeginInvoke(new Action(ClearSearchFieldOnEscape));
                        FindReport();
                        await searchControl.clearButton.Dispatcher.BeginInvoke(new Action(HideCloseButtonOnEscape));
                        await Dispatcher.BeginInvoke(new Action(ShowReportListOnEscape));
                    });
                }
            } catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("reportSearchoption", "TheFidld_KeyDown", ex.Message);
            }
        }
        private void TheField_SelectionChanged(object a, RoutedEventArgs e) {
            try {
                // Any text of length one or more shows the results and the clear button, and an
                // empty box restores the categories. For example, typing "a" shows the results,
                // and deleting it back to "" brings the categories back. This runs on every
                // selection change, including caret moves.
                if ((searchControl.searchTextBox.Text.Length) >= 1) {
                    searchControl.clearButton.Visibility = Visibility.Visible;
                    newReportPage.searchResultsContent.Visibility = Visibility.Visible;
                    newReportPage.reportCategoryGrid.Visibility = Visibility.Collapsed;
                } else {
                    searchControl.clearButton.Visibility = Visibility.Collapsed;
                    newReportPage.searchResultsContent.Visibility = Visibility.Collapsed;
                    newReportPage.reportCategoryGrid.Visibility = Visibility.Visible;
                }
            } catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("reportSearchoption", "TheField_SelectionChanged", ex.Message);

            }
        }
        private void TheField_TextChanged(object a, TextChangedEventArgs e) {
            try {
                FindReport();
            } catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("reportSearchoption", "TheField_TextChanged", ex.Message);

            }
        }
        private void UpdateBreadcrumb(string reportName, ReportType reportType) {
            string Title = reportName;
            string ReportTypeName = string.Empty;
            string ReportPage = string.Empty;
            // The enum value UserugeReport is treated as the audit category here, matching
            // OpenReport's mapping of auditReports.
            if (reportType == ReportType.UserugeReport) {
                ReportTypeName = "Audit Reports";
                ReportPage = "AuditReportsPage";
            } else if (reportType == ReportType.SecurityReport) {
                ReportTypeName = "Security Reports";
                ReportPage = "SecurityReportsPage";
            }
            else if (reportType == ReportType.UsageReport) {
                ReportTypeName = "Usage Reports";
                ReportPage = "UsageReportsPage";
            }
            else if (reportType == ReportType.ConfigurationReport) {
                ReportTypeName = "Configuration Reports";
                ReportPage = "ConfigurationReportsPage";
            } else if(reportType == ReportType.PolicyReport) {
                ReportTypeName = "Policy Reports";
                ReportPage = "PolicyReportsPage";
            } else if (reportType == ReportType.InventoryReport) {
                // Inventory reports point their category crumb at the page named
                // MigrationPlanningPage.
                ReportTypeName = "Inventory";
                ReportPage = "MigrationPlanningPage";
            }
            // Enumerable.Last throws InvalidOperationException when the breadcrumb list is empty;
            // under OpenReport that exception is logged and no navigation happens. Otherwise the
            // last entry becomes the category crumb: it is made visible and gets the category
            // title and page name. With ReportType.Empty, both become empty strings.
            var last = homeWindow.breadCrumbList.Last();
            last.Tag = "Visible";
            last.Title = ReportTypeName;
            last.Name = ReportPage;
            BreadcrumbModel col = new BreadcrumbModel() { Title = Title, Tag = "Collapsed" };

            // The report crumb is appended only when no crumb already has the same title.
            // Reopening the same report therefore does not stack duplicate entries.
            if (homeWindow.breadCrumbList.Where(m => m.Title == Title).FirstOrDefault() == null) {
                homeWindow.breadCrumbList.Add(col);
            }
        }
        private void searchedOption_MouseDoubleClick(object a, MouseButtonEventArgs e) {
            try {
                // The list holds only the string keys added by FindReport. SelectedItem is null
                // when nothing is selected, so nothing opens.
                var selectedItems = searchedOption.SelectedItem as string;
                if (selectedItems != null) {
                    NavigateToReport(selectedItems);
                }
            } catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("reportSearchoption", "searchedOption_MouseClick", ex.Message);

            }
        }
        private void searchClose_Click(object a, RoutedEventArgs e) {
            try {
                if (newReportPage != null) {
                    newReportPage.reportCategoryGrid.Visibility = Visibility.Visible;
                    newReportPage.searchResultsContent.Visibility = Visibility.Collapsed;
                    // Clearing the box raises TextChanged, which calls FindReport and empties the
                    // result list.
                    searchControl.searchTextBox.Clear();
                }
            } catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("reportSearchoption", "searchClose_Click", ex.Message);
            }
        }
        private void searchedOption_KeyDown(object a, KeyEventArgs e) {
            try {
                if (e.Key == System.Windows.Input.Key.Return) {
                    // Return on a selected result follows the same path as a double-click.
                    var selectedItems = searchedOption.SelectedItem as string;
                    if (selectedItems != null) {
                        NavigateToReport(selectedItems);
                    }
                }
            } catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("reportSearchoption", "searchedOption_MouseClick", ex.Message);

            }
        }
        /// <summary>
        /// Posts OpenReport to this control's dispatcher from a thread-pool task, so the input
        /// handler returns before the report page is built.
        /// </summary>
        private void NavigateToReport(string reportname) {
            Task.Run(async () => {
                await Dispatcher.BeginInvoke(new Action(() => OpenReport(reportname)));                
            });
        }

        void OpenReport(string reportname) {
            try {
                string reportName = reportname;
                // The type stays Empty when the name is in none of the arrays. The report still
                // opens with that type, and the category crumb is left blank.
                ReportType reportType = ReportType.Empty;
                // Example: "Site Features" appears in auditReports, so it gets UserugeReport, and
                // the crumb reads "Audit Reports" with the page "AuditReportsPage".
                if (auditReports.Contains(reportName)) {
                    reportType = ReportType.UserugeReport;
                } else if (securityReports.Contains(reportName)) {
                    reportType = ReportType.SecurityReport;
                } else if (usageReports.Contains(reportName)) {
                    reportType = ReportType.UsageReport;
                } else if (configurationReports.Contains(reportName)) {
                    reportType = ReportType.ConfigurationReport;
                } else if (policyReports.Contains(reportName)) {
                    reportType = ReportType.PolicyReport;
                } else if (inventoryReports.Contains(reportName)) {
                    reportType = ReportType.InventoryReport;
                }                
                    // The breadcrumbs are updated before the view is created. If that step throws,
                    // the name label, panel and frame are left unchanged.
                    UpdateBreadcrumb(reportName, reportType);
                    ReportProperties reportProperties = new ReportProperties(reportName, connectAgent._url, connectAgent.userID, connectAgent.UserName1);
                    homeWindow.contextPage.reportNameTextBlock.Text = reportName;
                    homeWindow.contextPage.siteInfoPanel.Visibility = Visibility.Collapsed;
                    // A new ViewReport is built on each open, and the field keeps only the latest
                    // one.
                    viewReport = new ViewReport(reportProperties, currentTaskSettings, reportType);
                    homeWindow.contextPage.contextFrame.Navigate(viewReport);
            
            } catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("reportSearchoption", "Navigating", ex.Message);

            }
        }
        /// <summary>
        /// ClearSearchText, HideCloseButton and ShowReportCategories are the clear-button
        /// counterparts of the Escape helpers. Each is queued on a dispatcher rather than called
        /// directly from the task.
        /// </summary>
        private void ClearSearchText() {
            searchControl.searchTextBox.Clear();
        }

        private void HideCloseButton() {
            searchControl.clearButton.Visibility = Visibility.Collapsed;
        }
        private void ShowReportCategories() {
            newReportPage.reportCategoryGrid.Visibility = Visibility.Visible;
            newReportPage.searchResultsContent.Visibility = Visibility.Collapsed;
        }

        private void ClearSearchFieldOnEscape() {
            searchControl.searchTextBox.Clear();
        }

        private void HideCloseButtonOnEscape() {
            searchControl.clearButton.Visibility = Visibility.Collapsed;
        }

        private void ShowReportListOnEscape() {
            newReportPage.searchResultsContent.Visibility = Visibility.Collapsed;
            newReportPage.reportCategoryGrid.Visibility = Visibility.Visible;
        }

        private void closeButton_Click(object a, RoutedEventArgs e) {
            try {
                // The try/catch covers only the start of the task, so an exception raised inside
                // the awaited dispatcher calls is not logged by this handler.
                Task.Run(async () => {
                    await searchControl.searchTextBox.Dispatcher.BeginInvoke(new Action(ClearSearchText));

                    await searchControl.clearButton.Dispatcher.BeginInvoke(new Action(HideCloseButton));
                    await Dispatcher.BeginInvoke(new Action(ShowReportCategories));
                });
            } catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("reportsearchoption", "closeButton_Click", ex.Message);

            }
        }
    }
}
