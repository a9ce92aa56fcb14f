/*
 * Gathers the options for one SharePoint report on a WPF page and turns them into a saved task
 * that a separate runner process executes. When the page loads, it reads the ReportProperties it
 * was given and connects. It fills the option lists, then shows, hides, relabels or disables
 * controls by testing the report name against the name arrays below, the report type, the licence
 * trial flag and any saved task being edited. A saved task's scope overrides the scope from
 * ReportProperties. When the report is run, RunReportAsync copies the chosen controls into the
 * shared taskSettings on the UI thread and saves it. Unless a schedule is applied, it then starts
 * DockitSPMgrJob.exe, and the progress panel and Generate button are reset afterwards on every
 * path.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.Utilities;
using Pelvera.SharePoint.Remoting;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;
using Pelvera.SharePoint.Remoting.RequestManagement;


namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ReportOptions.xaml
    /// </summary>
    public partial class ReportOptions : Page
    {
        #region Variables

        private UsageReports usageReports;
        internal ReportProperties reportProperties;
        private SecurityReports securityReports;
        private AuditReports auditReports;
        internal SPWeb currentSPWeb;
        /// <summary>
        /// Copied from reportProperties.UserId on load and written into the task as reportuserId.
        /// </summary>
        internal long reportUserId;
        /// <summary>
        /// Starts as the instance passed to the constructor. On load it is swapped for the saved
        /// task when a schedule edit matches, and RunReportAsync writes every choice into whichever
        /// instance it holds.
        /// </summary>
        internal TaskSettings taskSettings;
        /// <summary>
        /// RunReportAsync reads this both inside and after its UI-thread step. Once cancellation is
        /// requested, nothing is saved and no runner is started.
        /// </summary>
        internal CancellationTokenSource cancellationTokenSource;
        internal HttpRequestManager requestManager;
        internal ReportType reportType;
        internal Home window;
        internal BrowseDialogForPublish browseDialogForPublish;
        internal string SelectedDockitDocURL = "";
        internal SendMail sendMail;
        /// <summary>
        /// When true, the page opens with its schedule applied and shown, and a "Site Summary"
        /// report is switched to the site radio button.
        /// </summary>
        internal bool _isDashboardTask;
        private ViewResult viewResult;
        internal bool authentication;
        WindowInteropHelper _windowHelper;
        bool _letCreateScopeControls = false;
        /// <summary>
        /// When true, loading tries the saved task named by reportProperties.TaskName, and
        /// RunReportAsync saves under that name instead of the report name.
        /// </summary>
        internal bool _isScheduleEditApply;
        private bool isScopeControlsEmpty;

        /// <summary>
        /// Taken from reportProperties.UserName on load and saved as the task's reportUserName.
        /// </summary>
        string UserName = "";

        internal string _currentScopeURL = "";

        /// <summary>
        /// When the Selected Users option is chosen, the Name of each entry is joined with ";" into
        /// reportADUserNames.
        /// </summary>
        internal List<SelectedUser> selectedEffectivePermsSites = new List<SelectedUser>();
        internal List<string> selectedUserVisits = new List<string>();
        private TaskRuntimeMonitor taskMonitor = new TaskRuntimeMonitor();


        /// <summary>
        /// Reports in this list are mapped by GetReportTaskType to the "WebInstance" category and
        /// task type T108, before the report type is looked at. The same array is exposed as
        /// WebInstanceReports.
        /// </summary>
        internal string[] usageReportWithOptionalMail =
            new[]
                {
                    "Inactive Users", "List Hits", "List Hits - Monthly Usage", "List Visits",
                    "Page Hits", "Page Hits - Monthly Usage",
                    "Page Visits", "Site Hits Summary", "Site Hits Summary - Monthly Usage",
                    "Site Usage Summary", "Site Visitors", "Site Visitors - Monthly Usage",
                    "Stale Documents", "Stale Lists", "Stale Sites"
                };
        List<ComboboxModel> lstComboModel = new List<ComboboxModel>();

        internal string getGeneratedReportName = "";
        internal string sendMailReportName = "";
        String hyperlink = "";

        private Regex invalidNameCharacters = new Regex("[^a-zA-Z0-9\\s-><]");

        string nonValidWebAppWithScope = "";
        string secondURL = "";

        /// <summary>
        /// Every report-name array here is tested with Contains, which compares exactly, case
        /// included. So "(Library Only)" and "(Library only)" count as different names.
        /// </summary>
        internal string[] reportWithScope = new[]
                {
            "Inactive Users",
            "List Activity", "List Hits", "List Hits - Monthly Usage", "List Visits",
            
            "Page Hits", "Page Hits - Monthly Usage", "Page Visits",
            
            "Site Activity", "Site Hits Summary", "Site Hits Summary - Monthly Usage",
            "Site Usage Summary", "Site Visitors", "Site Visitors - Monthly Usage",
            "Stale Documents", "Stale Lists", "Stale Sites",
            "Audit Checked-In Items",
            "Audit Checked-Out Items",
            "Audit Copied Items",
            "Audit Custom Events",
            "Audit Item Actions",
            "Audit Profile Changed",
            "Audit Renamed Items",
            "Audit Restored Items",
            "Audit Visited Items",
            "Checked Out Documents (Library Only)",
            "Last Deleted Items",
            "Last Modified Items",
            "Newly Added Items",
            "Audit Deleted Sites",
            "Audit Deleted Lists",
            "Audit Group Member Changes",
            "Audit Log Trimming",
            "Audit Page Visits",
            "Audit Permission Changes",
            "Audit Permission Level Changes",
            "Audit Search",
            "Audit Settings Changes",
            "Audit Visited Items",
            "Checked Out Documents (Library only)","Checked Out Documents (Library only)",
            "User Visits"
        };

        /// <summary>
        /// A report in this list counts as scoped for isReportSupportingScopes. When it also has
        /// the web radio button checked, the URL box is disabled, the browse button is hidden and
        /// WebApplicationScopeCheck opens the web application scope dialog.
        /// </summary>
        internal string[] reportWithScopeWithoutInvitedOptions = new[]
                {
            "Content Alerts", "Content Type Utilization","Inactive Users",
            "Invited Users - Feature Status", "Page Hits", "Page Hits - Monthly Usage", "Publishing Pages and Layouts", "Recycle Bin Summary",
            
            "Site Activity", "Site Hits Summary", "Site Hits Summary - Monthly Usage",
            "Site Summary", "Site Usage Summary", "Site Visitors", "Site Visitors - Monthly Usage",
            "Stale Lists", "Stale Sites",
            "Taxonomy Terms Utilization", "Web Pages", "Web Parts Utilization",
            "Disabled Users in AD", "Deleted Users in AD", "Effective Permissions of Sites",           
            "Lists with Empty Permission",
            "Lists with Unique Permissions", "Sites with Empty Permission",
            "Sites with Unique Permissions", "Site Group Settings",
            "Site Permission Levels", "Site Permissions", "Site Security",
            "Audit Deleted Lists",
            "Audit Deleted Sites",
            "Audit Group Member Changes",
            "Audit Log Trimming",
            "Audit Page Visits",
            "Audit Permission Changes",
            "Audit Permission Level Changes",
            "Audit Search",
            "Audit Settings Changes",
            "Site Features",
            "Regional Settings",
            "List Templates",
            "Site Columns",
            "Site Content Types",
            "Site Settings",
            "Site Templates",
            "Site Workflows",
            "Web Parts", "Site Inventory", "Site Collection Inventory", "Inaccessible Objects"
            ,"SEO Properties"
        };

        /// <summary>
        /// A report in this list gets the "with items" scope radio button and the list selection
        /// grid. Without the full-scope licence, that radio button is disabled instead of the plain
        /// web one.
        /// </summary>
        internal string[] reportWithScopeWithItems = new[]
                {
            "File Types", "List Activity", "List Columns", "List Hits", "List Hits - Monthly Usage",
            "List Item Metadata", "List Item Summary", "List Summary", "List Views", "List Visits",
            "List Workflow Settings", "List Workflow Status", "Stale Documents", "Version History",
            "Effective Permissions of List Items", "Effective Permissions of Lists", "List Items with Empty Permission",
            "List Items with Unique Permissions", "Limited Access Permissions", "List Folders Security", "List Item Security", "List Permissions",
            "Inheritance Broken but no changes to Permission",
            "Audit Checked-In Items",
            "Audit Checked-Out Items",
            "Audit Copied Items",
            "Audit Custom Events",
            "Audit Item Actions",
            "Audit Profile Changed",
            "Audit Renamed Items",
            "List Inventory", "List Item Inventory", "Audit Restored Items",
            "Audit Visited Items",
            "Checked Out Documents (Library Only)",
            "Last Deleted Items",
            "Last Modified Items",
            "Newly Added Items",
            "List General Settings"
        };

        /// <summary>
        /// For these reports, the browse button is hidden on load, WebApplicationScopeCheck always
        /// opens the web application scope dialog, and isReportSupportingScopes returns true.
        /// </summary>
        internal string[] scopeReportsWhichHaveOnlySites = new[]
                {
            "Content Databases", "Managed Metadata Collection", "Page Visits",
            "Site Collection Summary", "Web Application Summary", "Authentication Providers",
            "Site Collection Administrators", "Sandboxed Solutions", "Site Collection Features", "Blocked File Types",
            "SharePoint Designer Settings - Site Collection Level", "Site Collection Quotas and Locks",
            "Alternate Access Mappings", "Site Collection Workflow Templates", "User Visits"
        };

        /// <summary>
        /// For these reports, the scope caption and radio panel are hidden, the URL box is
        /// disabled, and the web application scope dialog is always shown. "Content Databases" and
        /// "Web Application Summary" are also in the sites-only list, so both sets of rules apply
        /// to them.
        /// </summary>
        internal string[] scopeReportsWhichHaveOnlyApplications = new[]
                {
            "Farm Features", "Web Application Features", "Web Application User Permissions",
            "Web Part Pages Security",
            "Content Databases", "Web Application Summary", "Resource Throttling Settings",
            "Self Service Site Management", "SharePoint Designer Settings - Web Application Level",
            "Web Application Use Confirmation and Deletion", "Alternate Access Mappings - External Resource",
            "Data Retrieval Settings", "Managed Paths", "Web Application E-Mail Settings",
            "Web Application General Settings", "Search Application Managed Properties",
            "Search Application Crawled Properties"
        };

        /// <summary>
        /// Set from reportProperties.Name on load. Every report-name test on the page and in
        /// RunReportAsync compares against it.
        /// </summary>
        internal string selectedReportName = "";

        private StringCollection selectedScopes = new StringCollection();

        #endregion

        public ReportOptions(ReportProperties reportProperties, TaskSettings taskSettings, ReportType reportType, bool isScheduleEditApply, bool isDashboardTask)
        {
            InitializeComponent();
            this.reportProperties = reportProperties;
            this.taskSettings = taskSettings;
            this.reportType = reportType;
            _isScheduleEditApply = isScheduleEditApply;
            _isDashboardTask = isDashboardTask;
            // Controls are only configured in the Loaded handler. The handler removes itself at
            // the end of a successful run, so a later Loaded event does not repeat the setup.
            reportOptionsPage.Loaded += new RoutedEventHandler(ReportOptions_Loaded);
        }

        #region Controls Creation

        /// <summary>
        /// The order matters here. Connect and LoadData run first. Scope radio buttons are set from
        /// reportProperties and then overridden by the saved task's reportScope. Trial restrictions
        /// and schedule settings come last so they act on the final state. Any exception is logged
        /// and stops the rest of the setup.
        /// </summary>
        private void ReportOptions_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                sendMail = new SendMail(this);
                window = App.Current.MainWindow as Home;
                selectedReportName = reportProperties.Name;

                txtBrowseCurrentSiteCollectionURL.Text = reportProperties.Url;
                // The URL is kept in Tag as well as Text, so the value as received survives if the
                // box is edited.
                txtBrowseCurrentSiteCollectionURL.Tag =  (object)reportProperties.Url;
                Connect();
                reportUserId = reportProperties.UserId;
                UserName = reportProperties.UserName;
                taskSettings.SourceSite.SiteCollectionURL = reportProperties.Url;
                // The source site starts at scope 2 with the connected URL. RunReportAsync later
                // overwrites both with the user's actual choice.
                taskSettings.SourceSite.Scope = 2;

                // The cancel button on the loading overlay is wired to WorningClick.
                reportOptionsMainLoading.cancelHolderYes.Click += new RoutedEventHandler(WorningClick);

                LoadData();

                // The 18:82 star split of rows 1 and 2 is only applied when at least three rows
                // exist, so the indexer cannot go out of range.
                if (groupBoxWhatComponent.RowDefinitions.Count > 2)
                {
                    groupBoxWhatComponent.RowDefinitions[1].Height = new GridLength(18, GridUnitType.Star);
                    groupBoxWhatComponent.RowDefinitions[2].Height = new GridLength(82, GridUnitType.Star);
                }
                
                brsDlg.Visibility = System.Windows.Visibility.Visible;

                // These radio tests read the buttons as they stand before reportProperties.Scope
                // is applied further down.
                if (scopeReportsWhichHaveOnlySites.Contains(selectedReportName) ||
                    (reportWithScopeWithoutInvitedOptions.Contains(selectedReportName) && radioButtonScopeWeb.IsChecked == true) ||
                    (reportWithScopeWithItems.Contains(selectedReportName) && radioButtonScopeWebWithItems.IsChecked == true))
                {
                    brsDlg.Visibility = System.Windows.Visibility.Collapsed;
                }

                txtBrowseCurrentSiteCollectionURL.IsEnabled = true;

                // Both file name boxes start with the placeholder pattern
                // "<ReportName>-<Timestamp>".
                txtBoxHtmlExcelCSVName.Text = "<ReportName>-<Timestamp>";
                txtBoxCsvToSingleFile.Text = "<ReportName>-<Timestamp>";
                excelRadio.IsChecked = true;

                if (reportWithScopeWithItems.Contains(selectedReportName))
                {
                    radioButtonScopeWebWithItems.Visibility = System.Windows.Visibility.Visible;
                }

                // Stale reports get four date choices and the freshness label, with the combo
                // shifted 160 units right to make room for it.
                // AddDateOptionItemsAndSetDefaultSelectedValue keeps this list because their kind
                // is "Stale".
                if (selectedReportName == "Stale Sites" || selectedReportName == "Stale Lists" || selectedReportName == "Stale Documents")
                {
                    try
                    {
                        cmbDateOptionsExpdr.Items.Clear();
                        cmbDateOptionsExpdr.Items.Add("Last N Weeks");
                        cmbDateOptionsExpdr.Items.Add("Last N Days");
                        cmbDateOptionsExpdr.Items.Add("Last N Months");
                        cmbDateOptionsExpdr.Items.Add("Custom Date");
                        lblfreshness.Visibility = System.Windows.Visibility.Visible;
                        cmbMarginWithLblFresh.Margin = new Thickness(160, 2, 2, 2);
                    }
                    catch (Exception cmbErrorLogging)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "ReportOptions_Loaded"
                                    , "Stale", cmbErrorLogging.Message);
                    }
                }

                // Monthly usage reports get eight choices. This list is likewise kept later,
                // because their kind is "Monthly".
                if (selectedReportName == "List Hits - Monthly Usage" || selectedReportName == "Page Hits - Monthly Usage" || selectedReportName == "Site Hits Summary - Monthly Usage" || selectedReportName == "Site Visitors - Monthly Usage")
                {
                    try
                    {
                        cmbDateOptionsExpdr.Items.Clear();
                        cmbDateOptionsExpdr.Items.Add("This Week");
                        cmbDateOptionsExpdr.Items.Add("Last Week");
                        cmbDateOptionsExpdr.Items.Add("Last N Weeks");
                        cmbDateOptionsExpdr.Items.Add("Last N Days");
                        cmbDateOptionsExpdr.Items.Add("This Month");
                        cmbDateOptionsExpdr.Items.Add("Last Month");
                        cmbDateOptionsExpdr.Items.Add("Last N Months");
                        cmbDateOptionsExpdr.Items.Add("Custom Date");
                    }
                    catch (Exception cmbErrorLogging)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "ReportOptions_Loaded"
                                    , "Monthly", cmbErrorLogging.Message);
                    }
                }

                rboAllUsers.IsChecked = true;
                // The result decides whether the scope border is visible. For inventory reports,
                // the border is hidden again further down.
                _letCreateScopeControls = isReportSupportingScopes(selectedReportName);
                LogicForScopeSelectorAndScopeSnapshot(_letCreateScopeControls);

                // The saved range is put into the combo's Text. Days are restored only for "Last N
                // Days", and both dates only for "Custom Date".
                if (reportProperties.HasDateRange)
                {
                    cmbDateOptionsExpdr.Text = reportProperties.DateRange;

                    if (reportProperties.DateRange == "Last N Days")
                    {
                        txtBoxLastDaysExpdr.Text = reportProperties.Days.ToString();
                    }
                    else if (reportProperties.DateRange == "Custom Date")
                    {
                        DatePickerStartDateExpdr.Text = reportProperties.StartDate.ToString();
                        DatePickerEndDateExpdr.Text = reportProperties.EndDate.ToString();
                    }
                }

                // Scope numbers map to radio buttons: 1 current web, 2 site, 3 web, and 4 web with
                // items (that last one only from a saved task below). RunReportAsync writes the
                // same mapping back, so the choice survives a save.
                if (reportProperties.Scope == 3)
                {
                    radioButtonScopeWeb.IsChecked = true;
                }
                else if (reportProperties.Scope == 2)
                {
                    radioButtonScopeSite.IsChecked = true;
                }
                else if (reportProperties.Scope == 1)
                {
                    radioButtonScopeCurrentWeb.IsChecked = true;
                }

                // For item reports other than "Stale Documents", the list selection grid is shown.
                // It is greyed out when the current-web scope is chosen, and editable otherwise.
                if (reportWithScopeWithItems.Contains(selectedReportName) && radioButtonScopeCurrentWeb.IsChecked == true && selectedReportName != "Stale Documents")
                {
                    gridListSelection.Visibility = System.Windows.Visibility.Visible;
                    gridListSelection.IsEnabled = false;
                }
                else if (reportWithScopeWithItems.Contains(selectedReportName) && selectedReportName != "Stale Documents")
                {
                    gridListSelection.Visibility = System.Windows.Visibility.Visible;
                    gridListSelection.IsEnabled = true;
                }

                // The list combo always restarts with the single entry "All" selected, which is
                // what gets saved as ListTemplates unless it changes.
                cmbListSelection.Items.Clear();
                cmbListSelection.Items.Add("All");
                cmbListSelection.SelectedIndex = 0;

                // The kind is "Stale", "Monthly", "DateRange" or "". It decides whether the date
                // list built above is kept, replaced or handed to LoadDateRangeOption.
                string primaryKeywordsForTimeFrame = GetPrimaryKeywordsForTimeFrame(selectedReportName);
                
                AddDateOptionItemsAndSetDefaultSelectedValue(primaryKeywordsForTimeFrame);

                if (scopeReportsWhichHaveOnlyApplications.Contains(selectedReportName))
                {
                    tblkScope.Visibility = System.Windows.Visibility.Collapsed;
                    panelForRadioButton.Visibility = System.Windows.Visibility.Collapsed;
                }

                // "List Item Metadata" always runs on the current web, and its scope choice is
                // hidden.
                if (selectedReportName == "List Item Metadata")
                {
                    panelForRadioButton.Visibility = System.Windows.Visibility.Collapsed;
                    tblkScope.Visibility = System.Windows.Visibility.Collapsed;
                    radioButtonScopeCurrentWeb.IsChecked = true;
                }

                cmbScheduleFrequency.SelectedIndex = 0;

                if (selectedReportName == "Effective Permissions of Sites" ||
                    selectedReportName == "Effective Permissions of Lists" ||
                    selectedReportName == "Effective Permissions of List Items")
                {
                    labelSelectedUserName.Visibility = System.Windows.Visibility.Visible;
                    userSelectionPanel.Visibility = System.Windows.Visibility.Visible;
                }

                if (selectedReportName == "Effective Permissions of Users" || selectedReportName == "Inaccessible Objects")
                {
                    labelSelectedUserName.Visibility = System.Windows.Visibility.Visible;
                    userSelectionPanel.Visibility = System.Windows.Visibility.Visible;
                }

                if (selectedReportName == "User Visits" )
                {
                    labelSelectedUserName.Visibility = System.Windows.Visibility.Visible;
                    userSelectionPanel.Visibility = System.Windows.Visibility.Visible;
                }

                // These user and directory reports replace the scope radio panel with the domain
                // scope group, defaulting to the current domain. For three of them, RunReportAsync
                // later turns the domain choice into scope 2 or 1.
                if (selectedReportName == "Deleted Users in AD" || selectedReportName == "Disabled Users in AD" || selectedReportName == "User Visits" || selectedReportName == "Effective Permissions of Users" || selectedReportName == "Inaccessible Objects")
                {
                    panelForRadioButton.Visibility = System.Windows.Visibility.Collapsed;
                    groupBoxDomainScope.Visibility = System.Windows.Visibility.Visible;
                    radioButtonDomainScopeCurrentDomain.IsChecked = true;

                    if (selectedReportName == "Inaccessible Objects")
                    {
                        rboAllUsers.Content = "All Users";
                        rboSelectedUsers.Content = "Selected Users";
                    }
                    if (selectedReportName == "User Visits")
                    {
                        radioButtonDomainScopeCurrentDomain.Content = "Connected site collection";
                        radioButtonDomainScopeConnectedWebApplication.Content = "All site collections in web application";
                    }
                }

                // For "Site Collection Inventory", the current-web and web radio buttons are
                // relabelled as connected site collection versus the whole web application.
                if (selectedReportName == "Site Collection Inventory")
                {
                    radioButtonScopeCurrentWeb.Content = "Connected site collection";
                    radioButtonScopeCurrentWeb.IsChecked = true;
                    radioButtonScopeWeb.Content = "All site collections in web application";
                }

                if (selectedReportName == "Audit Deleted Sites" || selectedReportName == "Audit Deleted Lists")
                {
                    radioButtonScopeSite.Visibility = System.Windows.Visibility.Collapsed;
                }

                #region Discovery

                // Discovery reports keep the site and web radio buttons visible, except that "Site
                // Collection Inventory" hides the site one.
                if (reportType == ReportType.Discovery)
                {
                    if (selectedReportName == "Site Collection Inventory")
                    {
                        radioButtonScopeSite.Visibility = System.Windows.Visibility.Collapsed;
                    }
                    else
                    {
                        radioButtonScopeSite.Visibility = System.Windows.Visibility.Visible;
                        radioButtonScopeWeb.Visibility = System.Windows.Visibility.Visible;
                    }
                }
                else if (reportType == ReportType.Inventory)
                {
                    // Inventory reports swap the scope border for a single SnapShotSettings panel
                    // built for the "Site" scope. This must come after
                    // LogicForScopeSelectorAndScopeSnapshot, which hides the snapshot panel.
                    string specificScope = "Site";
                    borderForScopeControls.Visibility = Visibility.Collapsed;
                    scopeSnapShotPanelLstExpndr.Children.Clear();
                    var snapShotSettings = new SnapShotSettings(specificScope);
                    scopeSnapShotPanelLstExpndr.Children.Insert(0, snapShotSettings);
                    scopeSnapShotPanelLstExpndr.Visibility = System.Windows.Visibility.Visible;
                }

                #endregion

                if (selectedReportName == "Inactive Users" || selectedReportName == "Stale Documents" || selectedReportName == "Stale Lists" || selectedReportName == "Stale Sites")
                {
                    exportLocationLstExpndr.Visibility = System.Windows.Visibility.Visible;
                }

                // With a web application scope, the connected URL is not used for input, so the
                // box is disabled and browsing is hidden.
                if (scopeReportsWhichHaveOnlyApplications.Contains(selectedReportName) ||
                    (reportWithScopeWithoutInvitedOptions.Contains(selectedReportName) && radioButtonScopeWeb.IsChecked == true))
                {
                    txtBrowseCurrentSiteCollectionURL.IsEnabled = false;
                    brsDlg.Visibility = System.Windows.Visibility.Collapsed;
                }

                // Full scope depends on IsTrial2 of the logged-in user's licence, or of trialUser
                // when nobody is logged in. A logged-in user without LicenceInfo keeps it false.
                bool fullScopeAllowed = false;
                if (window.loginInfo.user != null)
                {
                    if (window.loginInfo.user.LicenceInfo != null)
                    {
                        fullScopeAllowed = window.loginInfo.user.LicenceInfo.IsTrial2;
                    }
                }
                else
                {
                    fullScopeAllowed = window.trialUser.IsTrial2;
                }

                // The saved task is accepted only if it loads, its ScheduleDetails.XML exists
                // under the tasks folder, and the current URL starts with its saved reportURL,
                // ignoring case. For example, ".../sites/a/b" matches a saved ".../SITES/A", but
                // ".../sites/b" does not.
                if (_isScheduleEditApply)
                {
                    var editedTask = TaskManagerBase.TasksFolderPath + "\\" + reportProperties.TaskName + "\\ScheduleDetails.XML";
                    var editedTaskSettings = TaskSettings.CreateInstance(reportProperties.TaskName, "");

                    if (editedTaskSettings != null && (txtBrowseCurrentSiteCollectionURL.Text.ToUpper()).StartsWith(editedTaskSettings.ReportInfo.reportURL.ToUpper()) && File.Exists(editedTask))
                    {
                        taskSettings = editedTaskSettings;

                        btnApplySchedules.IsChecked = true;
                        expanderSchedule.IsExpanded = true;
                        gridScheduleSettings.IsEnabled = true;
                    }
                }

                // Schedule controls are filled from whichever task is now held: the saved one when
                // the edit matched, otherwise the constructor's.
                LoadScheduleSettings(taskSettings);

                try
                {
                    // The task's scope wins over reportProperties.Scope. For the three user
                    // reports, scope 2 also selects the web application domain option. Any other
                    // value leaves the radio buttons as they were.
                    if (taskSettings.ReportInfo.reportScope == 1)
                    {
                        radioButtonScopeCurrentWeb.IsChecked = true;
                    }
                    else if (taskSettings.ReportInfo.reportScope == 2)
                    {
                        radioButtonScopeSite.IsChecked = true;
                        if (selectedReportName == "User Visits" || selectedReportName == "Effective Permissions of Users" || selectedReportName == "Inaccessible Objects")
                            radioButtonDomainScopeConnectedWebApplication.IsChecked = true;
                    }
                    else if (taskSettings.ReportInfo.reportScope == 3)
                    {
                        radioButtonScopeWeb.IsChecked = true;
                    }
                    else if (taskSettings.ReportInfo.reportScope == 4)
                    {
                        radioButtonScopeWebWithItems.IsChecked = true;
                    }
                }
                catch (Exception scopeErrorLogging)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "ReportOptions_Loaded"
                                , "Scope fixing", scopeErrorLogging.Message);
                }

                // Without full scope, only the widest scope option is disabled. That is the "with
                // items" one for item reports and the web one for the rest, plus the web
                // application domain option for the user reports.
                if (!fullScopeAllowed)
                {
                    if (reportWithScopeWithItems.Contains(selectedReportName))
                    {
                        radioButtonScopeWebWithItems.IsEnabled = false;
                    }
                    else
                    {
                        radioButtonScopeWeb.IsEnabled = false;
                    }

                    if (selectedReportName == "Deleted Users in AD" || selectedReportName == "Disabled Users in AD" || selectedReportName == "User Visits" || selectedReportName == "Effective Permissions of Users" || selectedReportName == "Inaccessible Objects")
                    {
                        radioButtonDomainScopeConnectedWebApplication.IsEnabled = false;
                    }
                }

                // With no schedule applied, mail, file share and SharePoint delivery are unticked
                // and their groups disabled.
                if (btnApplySchedules.IsChecked == false)
                {
                    chkMail.IsChecked = false;
                    checkBoxCreateExcel.IsChecked = false;
                    checkBoxToSharePoint.IsChecked = false;
                    sendEmail.IsEnabled = false;
                    groupBoxFileShare.IsEnabled = false;
                    groupBoxSharePointSite.IsEnabled = false;
                }

                // The export folder is shown and created if it is missing, so a later export has
                // somewhere to write.
                txtBoxSaveAsExcel.Text = TaskManagerBase.ExportFolderPath;
                if (!Directory.Exists(TaskManagerBase.ExportFolderPath))
                {
                    Directory.CreateDirectory(TaskManagerBase.ExportFolderPath);
                }

                if (_isDashboardTask)
                {
                    if (selectedReportName == "Site Summary")
                    {
                        radioButtonScopeSite.IsChecked = true;
                    }
                    ShowSchedule();
                }

                // This is reached only when every step above succeeded. After an exception the
                // handler stays attached and runs again on the next Loaded event.
                reportOptionsPage.Loaded -= new RoutedEventHandler(ReportOptions_Loaded);
            }
            catch (Exception errorLogging)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "ReportOptions_Loaded"
                            , errorLogging.Message);
            }
        }

        /// <summary>
        /// Opens the web application scope dialog modally, owned by the main window, for reports
        /// that need a web application scope. For all other reports it does nothing. ShowDialog
        /// blocks until the dialog closes, and any error is logged instead of being rethrown.
        /// </summary>
        public void WebApplicationScopeCheck()
        {
            try
            {
                if ((scopeReportsWhichHaveOnlyApplications.Contains(selectedReportName)) || (scopeReportsWhichHaveOnlySites.Contains(selectedReportName)) || (reportWithScopeWithoutInvitedOptions.Contains(selectedReportName) && radioButtonScopeWeb.IsChecked == true) || (reportWithScopeWithItems.Contains(selectedReportName) && radioButtonScopeWebWithItems.IsChecked == true))
                {
                    var webApplicationScope = new WebApplicationScope(this, true);
                    var window = App.Current.MainWindow as Home;
                    webApplicationScope.Owner = window;
                    webApplicationScope.Activate();
                    webApplicationScope.ShowDialog();

                }
            }
            catch (Exception webApplicationScopeErrorLogging)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "ReportOptions_Loaded"
                            , "Web Application Scopess", webApplicationScopeErrorLogging.Message);
            }
        }
        #endregion Controls Creation
    }

    /// <summary>
    /// ReportOptions: the fields the pieces share that no piece declares, and the last step of
    /// Generate (after the checks of InitializeReportOptions): the report's task is saved with its
    /// delivery and schedule settings and, unless it is scheduled, the task runner is started with
    /// the task name.
    /// </summary>
    public partial class ReportOptions : Page
    {
        /// <summary>
        /// Saved into the task as DeliveryOption.FileName when the report is run.
        /// </summary>
        internal string exportFileName = "";
        internal string publishFileName = "";
        private bool pasteCheckPending;
        private string textBeforePaste = "";
        private StringCollection favouriteUrls;
        private List<string> loadedUrls = new List<string>();

        // The names the result pages (ViewReport, ViewResult) give the page's controls and lists.
        internal bool cwd;
        internal CheckBox chkReportOptions { get { return btnApplySchedules; } }
        internal string[] WebInstanceReports { get { return usageReportWithOptionalMail; } }
        // The web application scope dialog hands the report and its type on to the result page.
        internal string Report { get { return selectedReportName; } }
        internal ReportType Actions { get { return reportType; } }

        /// <summary>
        /// Fills what the page offers before the report's settings are applied: the favourite
        /// site URLs and the scope captions of the report's category.
        /// </summary>
        private void LoadData()
        {
            // The category from GetReportCategory picks the scope captions. The same lookup is
            // what isReportSupportingScopes compares with "".
            LoadFavouriteUrls();
            LoadScopeOption(GetReportCategory(selectedReportName));
        }

        /// <summary>
        /// True when the report runs on a chosen scope (sites, lists, web applications).
        /// </summary>
        private bool isReportSupportingScopes(string reportName)
        {
            // A report counts as scoped when it has a category or sits in either of the two scope
            // arrays. For example, "Page Visits" counts through the sites-only list alone.
            return GetReportCategory(reportName) != "" || reportWithScopeWithoutInvitedOptions.Contains(reportName) || scopeReportsWhichHaveOnlySites.Contains(reportName);
        }

        /// <summary>
        /// Shows the scope choice for a report that has one; an inventory report's snapshot
        /// panel is shown in its place later.
        /// </summary>
        private void LogicForScopeSelectorAndScopeSnapshot(bool createScopeControls)
        {
            // The snapshot panel is always hidden here. The inventory branch of the Loaded handler
            // runs after this and shows it again.
            borderForScopeControls.Visibility = createScopeControls ? Visibility.Visible : Visibility.Collapsed;
            scopeSnapShotPanelLstExpndr.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// The kind of date list the report takes: stale and monthly reports got theirs on load,
        /// the other date range reports get the full list, the rest none.
        /// </summary>
        private string GetPrimaryKeywordsForTimeFrame(string reportName)
        {
            // "Stale" is tested before "Monthly". For example, "Stale Documents" gives "Stale" and
            // "Site Visitors - Monthly Usage" gives "Monthly", while other names fall through to
            // the date range test.
            if (reportName.StartsWith("Stale"))
                return "Stale";
            if (reportName.EndsWith("Monthly Usage"))
                return "Monthly";
            return DoesReportHasDateRangeOption(reportName) ? "DateRange" : "";
        }

        /// <summary>
        /// Fills the date list for the kind of report and selects the saved range, or the first.
        /// </summary>
        private void AddDateOptionItemsAndSetDefaultSelectedValue(string primaryKeywords)
        {
            // An empty kind is passed to LoadDateRangeOption(false) and stops here, without
            // restoring a saved range or picking a default.
            if (primaryKeywords == "")
            {
                LoadDateRangeOption(false);
                return;
            }
            // Only "DateRange" rebuilds the list. "Stale" and "Monthly" keep the lists the Loaded
            // handler built for them.
            if (primaryKeywords == "DateRange")
            {
                cmbDateOptionsExpdr.Items.Clear();
                foreach (string option in new[] { "This Week", "Last Week", "Last N Weeks", "Last N Days", "This Month", "Last Month", "Last N Months", "Custom Date" })
                    cmbDateOptionsExpdr.Items.Add(option);
            }
            if (reportProperties.HasDateRange)
                cmbDateOptionsExpdr.Text = reportProperties.DateRange;
            // With no saved range matched, the first entry is chosen. For example, a monthly
            // report with nothing saved starts on "This Week".
            if (cmbDateOptionsExpdr.SelectedIndex < 0)
                cmbDateOptionsExpdr.SelectedIndex = 0;
        }

        /// <summary>
        /// Goes on with the report once the web application scope dialog has accepted the
        /// credentials: Generate, with its licence check, its checks and the run.
        /// </summary>
        internal void LoadActions()
        {
            // BeginInvoke only queues GenerateReport on the page's dispatcher, so LoadActions
            // returns before the report is generated.
            Dispatcher.BeginInvoke(new Action(GenerateReport));
        }

        /// <summary>
        /// A dashboard task opens with its schedule applied and shown.
        /// </summary>
        private void ShowSchedule()
        {
            // Sets the same three controls as the matching schedule edit path in the Loaded
            // handler.
            btnApplySchedules.IsChecked = true;
            expanderSchedule.IsExpanded = true;
            gridScheduleSettings.IsEnabled = true;
        }

        /// <summary>
        /// Copies the page's choices into the task, saves it (the schedule with it) and, when no
        /// schedule is applied, starts DockitSPMgrJob.exe with the task name.
        /// </summary>
        private async System.Threading.Tasks.Task RunReportAsync()
        {
            // Both flags are set inside the UI-thread delegate and read after it, because awaiting
            // the dispatcher operation waits until that delegate has finished.
            bool scheduled = false;
            bool saved = false;
            try
            {
                await Dispatcher.BeginInvoke((Action)delegate
                {
                    try
                    {
                        // A cancelled run leaves saved false, so nothing is written and the runner
                        // is never started.
                        if (cancellationTokenSource.IsCancellationRequested)
                            return;
                        ReportInformation info = taskSettings.ReportInfo;
                        info.reportName = selectedReportName;
                        info.reportURL = txtBrowseCurrentSiteCollectionURL.Text.Trim();
                        // Maps the radio buttons back to scope numbers: current web 1, web 3, web
                        // with items 4, and anything else, including the site button, 2.
                        info.reportScope = radioButtonScopeCurrentWeb.IsChecked == true ? 1 : radioButtonScopeWeb.IsChecked == true ? 3 : radioButtonScopeWebWithItems.IsChecked == true ? 4 : 2;
                        // These three reports take their scope from the domain group instead: web
                        // application 2, current domain 1.
                        if (selectedReportName == "User Visits" || selectedReportName == "Effective Permissions of Users" || selectedReportName == "Inaccessible Objects")
                            info.reportScope = radioButtonDomainScopeConnectedWebApplication.IsChecked == true ? 2 : 1;
                        // The date fields are saved when the report was flagged with a range or
                        // has any time frame kind.
                        info.reportHasDateRange = reportProperties.HasDateRange || GetPrimaryKeywordsForTimeFrame(selectedReportName) != "";
                        if (info.reportHasDateRange)
                        {
                            info.ReportdateRange = cmbDateOptionsExpdr.Text;
                            // Text that is not a number leaves reportDays at 0, and a date picker
                            // with no date saves DateTime.MinValue.
                            int.TryParse(txtBoxLastDaysExpdr.Text, out info.reportDays);
                            info.reportStartDate = DatePickerStartDateExpdr.SelectedDate ?? DateTime.MinValue;
                            info.reportEndDate = DatePickerEndDateExpdr.SelectedDate ?? DateTime.MinValue;
                        }
                        info.reportuserId = reportUserId;
                        info.reportUserName = UserName;
                        // The collectors read "All users/groups in the site collection" or logins separated by ";",
                        // and the object kinds by their search scope names, separated by "," as the agent splits them.
                        info.reportADUserNames = rboSelectedUsers.IsChecked == true ? string.Join(";", selectedEffectivePermsSites.Select(m => m.Name)) : "All users/groups in the site collection";
                        info.reportADScope = "ADSiteSearchScope,ADListSearchScope,ADListItemSearchScope";
                        if (cmbListSelection.SelectedItem != null)
                            info.ListTemplates = cmbListSelection.SelectedItem.ToString();

                        taskSettings.SourceSite.URL = info.reportURL;
                        taskSettings.SourceSite.Scope = info.reportScope;
                        // GetReportTaskType fills reportCategory through its out parameter while
                        // returning the task type.
                        taskSettings.TaskType = GetReportTaskType(out info.reportCategory);
                        // When editing a schedule, the saved task name is reused. Otherwise the
                        // report name becomes the task name, so running the same report again
                        // saves under the same name.
                        taskSettings.TaskName = _isScheduleEditApply && !string.IsNullOrEmpty(reportProperties.TaskName) ? reportProperties.TaskName : selectedReportName;
                        taskSettings.SourceTaskName = taskSettings.TaskName;

                        taskSettings.DeliveryOption.IsExportNeeded = checkBoxCreateExcel.IsChecked == true;
                        taskSettings.DeliveryOption.ExportPath = txtBoxSaveAsExcel.Text;
                        taskSettings.DeliveryOption.FileName = exportFileName;
                        taskSettings.DeliveryOption.IsEmailNeeded = chkMail.IsChecked == true;
                        // A recipient kept in the box's Tag is preferred over the visible text.
                        taskSettings.DeliveryOption.EmailAddress = txtToAddress.Tag != null ? txtToAddress.Tag.ToString() : txtToAddress.Text;

                        scheduled = btnApplySchedules.IsChecked == true;
                        string errorMessage = "";
                        // If the schedule settings fail to save, the message is shown, progress
                        // hidden and Generate re-enabled. Returning here leaves saved false, so no
                        // runner starts.
                        if (!SaveScheduleSettings(ref errorMessage))
                        {
                            passwordErrorText.Text = errorMessage;
                            passwordErrorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = Visibility.Hidden;
                            btnGenerate.IsEnabled = true;
                            return;
                        }
                        // For an unscheduled run, the schedule is switched off before saving, so
                        // the stored task runs only now.
                        if (!scheduled)
                            taskSettings.ScheduleSettings.EnableSchedule = false;
                        saved = taskSettings.Save();
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "RunReport", ex.Message);
                    }
                });

                // The runner starts only for a saved, unscheduled and uncancelled task.
                if (!saved || scheduled || cancellationTokenSource.IsCancellationRequested)
                    return;

                TaskManagerBase.RunTaskNow = true;
                System.Diagnostics.Process runner = new System.Diagnostics.Process();
                runner.EnableRaisingEvents = true;
                // EnableRaisingEvents is needed for Exited to fire, and the task monitor uses that
                // event to learn when the runner ends.
                runner.Exited += new EventHandler(taskMonitor.TaskRunnerProcess_Exited);
                runner.StartInfo.FileName = System.Windows.Forms.Application.StartupPath + "\\DockitSPMgrJob.exe";
                // The task name is quoted and any quote inside it escaped. For example, My "A"
                // becomes "My \"A\"" /noprompt.
                runner.StartInfo.Arguments = "\"" + (taskSettings.TaskName ?? string.Empty).Replace("\"", "\\\"") + "\" /noprompt";
                runner.StartInfo.Verb = "Open";
                runner.Start();
                // The running task is recorded under its name, and MyHub.isTaskRefreshNeeded asks
                // for the task list to be refreshed.
                taskMonitor.AddTaskToRunningList(taskSettings.TaskName, runner);
                MyHub.isTaskRefreshNeeded = true;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "RunReport", ex.Message);
            }
            finally
            {
                // This runs on every path, including early returns and exceptions, so the progress
                // panel always closes and Generate is always enabled again.
                await Dispatcher.BeginInvoke((Action)delegate
                {
                    progressPanel.Visibility = Visibility.Collapsed;
                    btnGenerate.IsEnabled = true;
                });
            }
        }

        /// <summary>
        /// The task type and category the runner and the result views know the report by (as the
        /// result page's regenerate sets them).
        /// </summary>
        private string GetReportTaskType(out string category)
        {
            // Web instance reports and "User Visits" are matched by name before the report type is
            // looked at. For example, "Page Hits" gets "WebInstance" and T108 whatever its report
            // type, while "User Visits" gets T106.
            if (usageReportWithOptionalMail.Contains(selectedReportName) || selectedReportName == "User Visits")
            {
                category = "WebInstance";
                return selectedReportName == "User Visits" ? "T106" : "T108";
            }
            // Report types not listed here, Discovery among them, fall to Usage with T108.
            // Inventory and MigrationPlanning share T111, and Compliance shares T106 with "User
            // Visits".
            switch (reportType)
            {
                case ReportType.Security:
                    category = "Security";
                    return "T107";
                case ReportType.Configuration:
                    category = "Configuration";
                    return "T110";
                case ReportType.Compliance:
                    category = "Audit & Compliance";
                    return "T106";
                case ReportType.Policy:
                    category = "Policy";
                    return "T109";
                case ReportType.MigrationPlanning:
                case ReportType.Inventory:
                    category = "MigrationPlanning";
                    return "T111";
                default:
                    category = "Usage";
                    return "T108";
            }
        }
    }
}
