/*
 * Hosts the per-site context view: a left menu list box drives a frame that shows the dashboard,
 * audit settings, reports, history, scheduled jobs and task board pages, and the shared breadcrumb
 * list on the main Home window is cut and extended to match. Navigating handlers trim breadcrumbs
 * before the frame switches content. Navigated handlers then re-sync the menu selection and add
 * the page's crumbs through AddContextbreadcrumb and AddBreadcrumb. On load the page fills the
 * parent window's header and builds the user options menu, and in notification mode it jumps to
 * the report detail chosen by the main window's current task. Mouse enter and leave animate the
 * menu border between a narrow and a wide width.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media.Animation;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Dialogs;
using Pelvera.Windows.Application.Logging;
using System.Linq;
using System.Windows.Navigation;
using System.IO;
using MenuItem = Pelvera.SPInsight.Metro.MetroMenuItem;

namespace Pelvera.SPInsight.Pages
{
    public partial class contextPage : Page
    {
        #region Variables
        /// <summary>
        /// Items for the userOptions list. SetAvatarDetails clears and refills it with the
        /// switch-user and sign-out entries, and userOptions_SelectionChanged_1 matches on their
        /// Name.
        /// </summary>
        internal List<MenuItem> menu = new List<MenuItem>();
        /// <summary>
        /// Filled by RestoreQuickLaunch and stays null until that runs.
        /// </summary>
        private QuickLaunch _quickLaunch = null;
        /// <summary>
        /// The main Home window, looked up from Application.Current.MainWindow on load or before
        /// the first frame navigation. Its breadCrumbList is the shared breadcrumb trail that every
        /// handler here edits.
        /// </summary>
        internal Home _parentPage;
        /// <summary>
        /// The connection page passed to the constructor. Every child page created here receives
        /// it, and its SearchUrlBox text and userID are copied into currentTask before a report
        /// page is built.
        /// </summary>
        internal ConnectAgent mainpage;
        /// <summary>
        /// Dashboard page created once in the constructor and reused by menu index 0 and
        /// backButton_Click. userOptions_SelectionChanged replaces it with a fresh instance.
        /// </summary>
        internal ContextDashBoard cDashborad;
        internal AuditSettings auditSettings;
        internal ManageScheduleJobs jobsettings;
        /// <summary>
        /// Cleared when the frame arrives at the dashboard. Page_Loaded checks the active context
        /// page's copy for null before building one.
        /// </summary>
        internal NewReport newReport;
        internal TaskSettings currentTask;
        /// <summary>
        /// historypage, jobsettings and taskBoard are created on first use and then reused across
        /// menu switches. auditSettings, by contrast, is rebuilt on every selection.
        /// </summary>
        internal HistoryPage historypage;
        internal TaskBoard taskBoard;
        internal object contextState;
        internal bool contextFlag;
        /// <summary>
        /// Only NotificationMode is tested, in Page_Loaded, where it opens a report directly.
        /// </summary>
        internal ApplicationMode appMode;
        #endregion

        #region Constructor
        /// <summary>
        /// Binds the menu list to a new "Context" MetroMenu, creates the dashboard up front and
        /// shows the agent's selected site name. Main-window work is deferred to the Loaded event.
        /// The agent must be non-null, because SelectedSiteName is read here.
        /// </summary>
        public contextPage(ConnectAgent agent, TaskSettings taskSettings,ApplicationMode applicationMode)
        {
            InitializeComponent();
            appMode = applicationMode;
            mainpage = agent;
            currentTask = taskSettings;
            // The order of entries in this menu fixes the index each page uses in
            // contextListBox_SelectionChanged and contextFrame_Navigated.
            MetroMenu items = new MetroMenu("Context");
            contextListBox.DataContext = items;
            cDashborad = new ContextDashBoard(mainpage);
            this.Loaded += new RoutedEventHandler(Page_Loaded);
            SiteNameTextBlock.Text = mainpage.SelectedSiteName;
        }

        /// <summary>
        /// Builds only the XAML. Every field stays null and Loaded is not subscribed, so
        /// Page_Loaded never runs for an instance made this way.
        /// </summary>
        public contextPage()
        {
            InitializeComponent();
        }
        #endregion

        /// <summary>
        /// Rebuilds the two entries of the user options drop-down. Errors are logged under the
        /// label "load" instead of being thrown.
        /// </summary>
        private void SetAvatarDetails()
        {
            try
            {
                userOptions.ItemsSource = null;

                // Name is the key that userOptions_SelectionChanged_1 compares against ("SignOut",
                // "Switch user").
                MenuItem signOut = new MenuItem();
                signOut.Image = "../Images/logOut.png";
                signOut.Name = "SignOut";

                MenuItem usr = new MenuItem();
                usr.Image = "../Images/switchUser.png";
                usr.Name = "Switch user";

                menu.Clear();
                menu.Add(usr);
                menu.Add(signOut);

                // ItemsSource ignores an assignment of the reference it already holds, and a plain
                // List raises no change events. Going through null and a throwaway empty list
                // therefore forces the list box to re-read menu after the Clear and Add calls.
                List<MenuItem> newList = new List<MenuItem>();
                userOptions.ItemsSource = newList;
                userOptions.ItemsSource = menu;
            }
            catch (Exception e)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "load", e.Message);
            }
        }

        /// <summary>
        /// The selected index, not the item title, picks the page: 0 dashboard, 1 audit settings, 2
        /// reports, 3 history, 4 scheduled jobs, 5 task board. contextFrame_Navigated sets the same
        /// indices back, so both places must change together. Any other index only restores the
        /// header.
        /// </summary>
        private void contextListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // A zero-width first column means the menu column is hidden. The first selection
                // after that shows the column, the header grid and the menu border again.
                if (contextGrid.ColumnDefinitions[0].Width == new GridLength(0))
                {
                    contextGrid.ColumnDefinitions[0].Width = new GridLength(30, GridUnitType.Auto);
                    contextHeaderGrid.Visibility = Visibility.Visible;
                    menuBorder.Visibility = Visibility.Visible;
                }

                // This is null when nothing is selected; setting MenuItem then throws, and the
                // exception is logged.
                MetroMenuItem item = contextListBox.SelectedItem as MetroMenuItem;

                if (contextListBox.SelectedIndex == 0)
                {
                    contextFrame.Navigate(cDashborad);
                    // MenuItem holds a visibility string for the item's sub-menu, and most pages
                    // collapse it.
                    item.MenuItem = "Collapsed";
                }

                else if (contextListBox.SelectedIndex == 1)
                {
                    // Unlike the other pages, audit settings is rebuilt here on each selection, so
                    // every visit starts from a new instance.
                    auditSettings = new AuditSettings(mainpage);
                    contextFrame.Navigate(auditSettings);
                    item.MenuItem = "Collapsed";
                }

                else if (contextListBox.SelectedIndex == 2)
                {
                    // The task's source site is refreshed from the connection page's current URL
                    // box and user ID before NewReport receives it.
                    if (currentTask != null)
                    {
                        currentTask.SourceSite.URL = mainpage.SearchUrlBox.Text;
                        currentTask.SourceSite.UserId = mainpage.userID.ToString();
                    }

                    // While a ViewReport result is shown in the frame, selecting Reports keeps
                    // that result rather than replacing it with a fresh NewReport.
                    if (!(contextFrame.Content is ViewReport))
                    {
                        newReport = new NewReport(mainpage, currentTask);
                        contextFrame.Navigate(newReport);
                    }

                    // A border width of exactly 46 is treated as the collapsed menu and hides the
                    // sub-menu. Any other width shows it.
                    if (menuBorder.Width == 46)
                        item.MenuItem = "Collapsed";
                    else
                        item.MenuItem = "Visible";
                }

                else if (contextListBox.SelectedIndex == 3)
                {
                    // Created on first selection and reused after that, so the same HistoryPage
                    // instance comes back on each visit.
                    if (historypage == null)
                        historypage = new HistoryPage(mainpage);

                    contextFrame.Navigate(historypage);

                    item.MenuItem = "Collapsed";
                }

                else if (contextListBox.SelectedIndex == 4)
                {
                    if (jobsettings == null)
                        jobsettings = new ManageScheduleJobs(mainpage);

                    contextFrame.Navigate(jobsettings);
                    item.MenuItem = "Collapsed";
                }

                else if (contextListBox.SelectedIndex == 5)
                {
                    if (taskBoard == null)
                        taskBoard = new TaskBoard(mainpage);
                    contextFrame.Navigate(taskBoard);
                    item.MenuItem = "Collapsed";
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "contextListBox_SelectionChanged", exc.Message);
            }
        }

        /// <summary>
        /// Trims crumbs after the first four before a notification report is shown. The first four
        /// entries are never touched, and nothing happens with four or fewer. If the main window is
        /// not a Home, this throws and the caller's catch logs it.
        /// </summary>
        private void CleanBreadCrumb()
        {
            Home _mainPage = Application.Current.MainWindow as Home;

            if (_mainPage.breadCrumbList.Count > 4)
            {
                for (int i = 4; i < _mainPage.breadCrumbList.Count; i++)
                {
                    BreadcrumbModel bct = _mainPage.breadCrumbList[i];
                    if (bct != null)
                        _mainPage.breadCrumbList.Remove(bct);
                }
            }
        }

        /// <summary>
        /// Runs once the page is loaded. It publishes the site name and sign-out control to the
        /// Home header and shows the dashboard refresh control while index 0 is selected. It then
        /// fills the user options and, in notification mode, jumps straight to the report named by
        /// the main window's CurrentTask.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                _parentPage = Application.Current.MainWindow as Home;
                _parentPage.LoginUserName.LoginName = mainpage.SelectedSiteName;
                _parentPage.LoginUserName.LoginNameVisibility = Visibility.Visible;
                _parentPage.SignOutVisible.SignOutVisibility = Visibility.Visible;

                if (contextListBox.SelectedIndex == 0)
                {
                    _parentPage.RefreshVisibility.RefreshForDashboardVisibility = Visibility.Visible;
                }

                SetAvatarDetails();

                // Notification mode also needs an active context page on the main window.
                // Everything below works through that page's newReport rather than this page's
                // fields.
                if (appMode==ApplicationMode.NotificationMode && _parentPage.activeContextPage !=null)
                {
                    // With no reports page yet, one is built for this page and its crumbs are set.
                    // AddBreadcrumb first strips the other known page titles, then
                    // AddContextbreadcrumb adds the Reports crumb.
                    if (_parentPage.activeContextPage.newReport == null)
                    {
                        if (currentTask != null)
                        {
                            currentTask.SourceSite.URL = mainpage.SearchUrlBox.Text;
                            currentTask.SourceSite.UserId = mainpage.userID.ToString();
                        }

                        // This page is built but not navigated to here. The branches below read
                        // the active context page's newReport; if that is still null they throw,
                        // and the error is logged.
                        newReport = new NewReport(mainpage, currentTask);

                        AddBreadcrumb(newReport.Title);
                        AddContextbreadcrumb(newReport.Title, newReport.Name);
                    }

                    // ReportType selects which report sub-page of the active NewReport is created
                    // (once, then reused) and navigated to. DisplayReportDetail then opens
                    // CurrentTask.ReportName in it. A type not listed here leaves the reports page
                    // as it is.
                    if (_parentPage.CurrentTask.ReportType == "T106")
                    {
                        // The audit and usage branches also push their own breadcrumbs when the
                        // sub-page is first created; the others only navigate.
                        if (_parentPage.activeContextPage.newReport.auditReports == null)
                        {
                            _parentPage.activeContextPage.newReport.auditReports = new AuditReports(_parentPage.activeContextPage.newReport, _parentPage.activeContextPage.newReport.mainpage,_parentPage.activeContextPage.newReport._quickLaunch);
                            _parentPage.activeContextPage.newReport.contextFrame.Navigate(_parentPage.activeContextPage.newReport.auditReports);
                            _parentPage.activeContextPage.newReport.AddBreadcrumb(_parentPage.activeContextPage.newReport.auditReports.Title);
                            _parentPage.activeContextPage.newReport.AddContextbreadcrumb(_parentPage.activeContextPage.newReport.auditReports.Title, _parentPage.activeContextPage.newReport.auditReports.Name);
                        }
                       // Crumbs beyond the first four are trimmed every time, whether the sub-page
                       // was just created or reused.
                       CleanBreadCrumb();
                        _parentPage.activeContextPage.newReport.auditReports.DisplayReportDetail(_parentPage.CurrentTask.ReportName, false);
                    }

                    else if (_parentPage.CurrentTask.ReportType == "T107")
                    {
                        if (_parentPage.activeContextPage.newReport.securityReports == null)
                        {
                            _parentPage.activeContextPage.newReport.securityReports = new SecurityReports(_parentPage.activeContextPage.newReport, _parentPage.activeContextPage.newReport.mainpage, _parentPage.activeContextPage.newReport._quickLaunch);
                            _parentPage.activeContextPage.newReport.contextFrame.Navigate(_parentPage.activeContextPage.newReport.securityReports);
                        }
                        CleanBreadCrumb();
                        _parentPage.activeContextPage.newReport.securityReports.DisplayReportDetail(_parentPage.CurrentTask.ReportName, false);
                    }

                    else if (_parentPage.CurrentTask.ReportType == "T109")
                    {


                        // Moves the reports list to index 2 before the policy sub-page is created.
                        // The configuration, migration and inventory branches use 4, 5 and 6; the
                        // audit, security and usage branches leave the list alone.
                        _parentPage.activeContextPage.newReport.reportList.SelectedIndex = 2;
                        if (_parentPage.activeContextPage.newReport.policyReports == null)
                        {
                            _parentPage.activeContextPage.newReport.policyReports = new PolicyReports(_parentPage.activeContextPage.newReport, _parentPage.activeContextPage.newReport.mainpage, _parentPage.activeContextPage.newReport._quickLaunch);
                            _parentPage.activeContextPage.newReport.contextFrame.Navigate(_parentPage.activeContextPage.newReport.policyReports);
                        }
                        CleanBreadCrumb();
                        _parentPage.activeContextPage.newReport.policyReports.DisplayReportDetail(_parentPage.CurrentTask.ReportName, false,false);
                    }

                    else if (_parentPage.CurrentTask.ReportType == "T108")
                    {
                        if (_parentPage.activeContextPage.newReport.permissionReports == null)
                        {
                            // The permissionReports field holds a UsageReports page, whose
                            // DisplayReportDetail takes an extra NavigationType.None argument.
                            _parentPage.activeContextPage.newReport.permissionReports = new UsageReports(_parentPage.activeContextPage.newReport, _parentPage.activeContextPage.newReport.mainpage, _parentPage.activeContextPage.newReport._quickLaunch);
                            _parentPage.activeContextPage.newReport.contextFrame.Navigate(_parentPage.activeContextPage.newReport.permissionReports);
                            _parentPage.activeContextPage.newReport.AddBreadcrumb(_parentPage.activeContextPage.newReport.permissionReports.Title);
                            _parentPage.activeContextPage.newReport.AddContextbreadcrumb(_parentPage.activeContextPage.newReport.permissionReports.Title, _parentPage.activeContextPage.newReport.permissionReports.Name);
                        }
                        CleanBreadCrumb();
                        _parentPage.activeContextPage.newReport.permissionReports.DisplayReportDetail(_parentPage.CurrentTask.ReportName, false,false, NavigationType.None);
                    }

                    else if (_parentPage.CurrentTask.ReportType == "T110")
                    {
                        _parentPage.activeContextPage.newReport.reportList.SelectedIndex = 4;
                        if (_parentPage.activeContextPage.newReport.configurationReports == null)
                        {
                            _parentPage.activeContextPage.newReport.configurationReports = new ConfigurationReports(_parentPage.activeContextPage.newReport, _parentPage.activeContextPage.newReport.mainpage, _parentPage.activeContextPage.newReport._quickLaunch);
                            _parentPage.activeContextPage.newReport.contextFrame.Navigate(_parentPage.activeContextPage.newReport.configurationReports);
                        }
                        CleanBreadCrumb();
                        _parentPage.activeContextPage.newReport.configurationReports.DisplayReportDetail(_parentPage.CurrentTask.ReportName,false);
                    }

                    else if (_parentPage.CurrentTask.ReportType == "T112")
                    {
                        _parentPage.activeContextPage.newReport.reportList.SelectedIndex = 6;
                        if (_parentPage.activeContextPage.newReport.inventoryReports == null)
                        {
                            // The reports page's progress grid is hidden only when the inventory
                            // page is first created.
                            _parentPage.activeContextPage.newReport.progressGrid.Visibility = Visibility.Collapsed;
                            _parentPage.activeContextPage.newReport.inventoryReports = new InventoryPage(_parentPage.activeContextPage.newReport, _parentPage.activeContextPage.newReport.mainpage, _parentPage.activeContextPage.newReport._quickLaunch);
                            _parentPage.activeContextPage.newReport.contextFrame.Navigate(_parentPage.activeContextPage.newReport.inventoryReports);
                        }
                        CleanBreadCrumb();
                        _parentPage.activeContextPage.newReport.inventoryReports.DisplayReportDetail(_parentPage.CurrentTask.ReportName);
                    }

                    else if (_parentPage.CurrentTask.ReportType == "T111")
                    {
                        _parentPage.activeContextPage.newReport.reportList.SelectedIndex = 5;
                        if (_parentPage.activeContextPage.newReport.migrationPlanning == null)
                        {
                            _parentPage.activeContextPage.newReport.migrationPlanning = new MigrationPlanning(_parentPage.activeContextPage.newReport,_parentPage.activeContextPage.newReport.mainpage, _parentPage.activeContextPage.newReport._quickLaunch);
                            _parentPage.activeContextPage.newReport.contextFrame.Navigate(_parentPage.activeContextPage.newReport.migrationPlanning);
                        }
                        CleanBreadCrumb();
                        _parentPage.activeContextPage.newReport.migrationPlanning.DisplayReportDetail(_parentPage.CurrentTask.ReportName, false);
                    }
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "Page_Loaded", exc.Message);
            }
        }

        /// <summary>
        /// Removes one "Audit Reports" crumb when it sits exactly at index 4; anything else at that
        /// position is left alone. A null _parentPage (Loaded not yet fired) makes this a no-op.
        /// </summary>
        internal void CleanHistoryBreadCrumb()
        {
            try
            {
                if (_parentPage != null && _parentPage.breadCrumbList.Count > 4 && _parentPage.breadCrumbList[4].Title == "Audit Reports")
                {
                    _parentPage.breadCrumbList.RemoveAt(4);
                }
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "CleanBreadCrumb", exp.Message);
            }
        }

        /// <summary>
        /// Runs before the frame changes content and trims the shared breadcrumbs for the
        /// destination page. contextFrame_Navigated adds the new page's crumbs afterwards.
        /// </summary>
        private void contextFrame_Navigating(object sender, System.Windows.Navigation.NavigatingCancelEventArgs e)
        {
            try
            {
                // The main window may not be cached yet if the first navigation happens before
                // Loaded.
                if (_parentPage == null)
                    _parentPage = Application.Current.MainWindow as Home;

                if (_parentPage != null)
                {
                    if (e.Content is NewReport)
                    {
                        if (_parentPage.breadCrumbList.Count > 4)
                        {
                            // "i--, i++" leaves i fixed at 4, so each pass removes whatever now
                            // sits at index 4 until only four crumbs remain. For example, with
                            // seven crumbs, index 4 is removed three times. After each removal the
                            // crumb at index 3 gets Tag "Collapsed".
                            for (int i = 4; i < _parentPage.breadCrumbList.Count; i--, i++)
                            {
                                _parentPage.breadCrumbList.RemoveAt(i);
                                if (_parentPage.breadCrumbList.Count > 3)
                                {
                                    BreadcrumbModel item = _parentPage.breadCrumbList[3];
                                    item.Tag = "Collapsed";
                                }
                            }
                        }
                    }
                    else if (e.Content is AuditSettings)
                    {
                        if (_parentPage.breadCrumbList.Count > 3)
                        {
                            // Same fixed-index loop as above, but it cuts the trail down to three
                            // crumbs.
                            for (int i = 3; i < _parentPage.breadCrumbList.Count; i--, i++)
                            {
                                _parentPage.breadCrumbList.RemoveAt(i);
                            }
                        }
                    }
                    else if (e.Content is HistoryPage || e.Content is ManageScheduleJobs || e.Content is TaskBoard)
                    {
                          // The back button is hidden for these pages. The loop then cuts crumbs
                          // to three; with three or fewer its condition fails at once, so no
                          // separate count check is needed.
                          backButton.Visibility = Visibility.Collapsed;

                        for (int i = 3; i < _parentPage.breadCrumbList.Count; i--, i++)
                        {
                            _parentPage.breadCrumbList.RemoveAt(i);
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "contextFrame_Navigating", exc.Message);
            }
        }

        /// <summary>
        /// Builds a fresh dashboard on every selection and shows it. The earlier cDashborad
        /// instance is dropped.
        /// </summary>
        private void userOptions_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            cDashborad = new ContextDashBoard(mainpage);
            contextFrame.Navigate(cDashborad);
        }

        /// <summary>
        /// Adds one crumb unless a crumb with the same title already exists, which keeps titles
        /// unique in the trail. The four listed top-level titles get Tag "Collapsed"; every other
        /// title gets "Visible". Errors are logged under the label "AddBreadcrumb".
        /// </summary>
        private void AddContextbreadcrumb(string Title, string name)
        {
            try
            {
                if (Title == "Dashboard" || Title == "Audit Settings" || Title == "Scheduled Reports" || Title == "Task Status")
                {
                    BreadcrumbModel newbreadCrumb = new BreadcrumbModel()
                    {
                        Title = Title,
                        Name = name,
                        Tag = "Collapsed"
                    };
                    // Only the first matching title is looked up, so a duplicate call with the
                    // same title adds nothing.
                    if (_parentPage.breadCrumbList.Where(m => m.Title == Title).FirstOrDefault() == null)
                    {
                        _parentPage.breadCrumbList.Add(newbreadCrumb);
                    }
                }
                else
                {
                    BreadcrumbModel newbreadCrumb = new BreadcrumbModel()
                    {
                        Title = Title,
                        Name = name,
                        Tag = "Visible"
                    };
                    if (_parentPage.breadCrumbList.Where(m => m.Title == Title).FirstOrDefault() == null)
                    {
                        _parentPage.breadCrumbList.Add(newbreadCrumb);
                    }
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "AddBreadcrumb", exc.Message);
            }

        }

        /// <summary>
        /// Adds nothing. For each listed page title other than Title, it removes the first crumb
        /// with that title, leaving the current page's crumb and any crumb with an unlisted title.
        /// For example, with Title "History", "Dashboard" and "Reports" crumbs are removed while
        /// "History" and "Audit Reports" stay.
        /// </summary>
        private void AddBreadcrumb(string Title)
        {
            try
            {
                List<string> pages = new List<string>
                {
                    "Dashboard",
                    "Settings",
                    "Reports",
                    "Audit Settings",
                    "Email Server",
                    "History",
                    "Report Details",
                    "View Result",
                    "Scheduled Reports",
                    "Task Status"
                };
                foreach (string PageTitle in pages)
                {
                    if (PageTitle != Title)
                    {
                        BreadcrumbModel removefiltertextpage = _parentPage.breadCrumbList.Where(m => m.Title == PageTitle).FirstOrDefault();
                        if (removefiltertextpage != null)
                            _parentPage.breadCrumbList.Remove(removefiltertextpage);
                    }
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "RemoveBreadcrumb", exc.Message);
            }
        }

        /// <summary>
        /// Runs after the frame shows a page. It hides the dashboard refresh control by default,
        /// syncs contextListBox to the page type, cuts crumbs to the first two and adds the page's
        /// own. Setting SelectedIndex raises contextListBox_SelectionChanged only when the index
        /// actually changes, and that handler then navigates to the page for that index.
        /// </summary>
        private void contextFrame_Navigated(object sender, NavigationEventArgs e)
        {
            if (_parentPage != null)
            {
                _parentPage.RefreshVisibility.RefreshForDashboardVisibility = Visibility.Collapsed;
            }
            _parentPage.BackControl.BrowseBackVisibility = Visibility.Visible;
            try
            {
                if (e.Content is ContextDashBoard)
                {
                    // The NewReport branch below does not cut crumbs to two; the Navigating
                    // handler has already trimmed them to four.
                    contextListBox.SelectedIndex = 0;
                    ContextDashBoard cdashBoard = e.Content as ContextDashBoard;
                    if (_parentPage.breadCrumbList.Count > 2)
                    {
                        // Same fixed-index loop: i stays 2, so only the first two crumbs survive.
                        for (int i = 2; i < _parentPage.breadCrumbList.Count; i--, i++)
                        {
                            _parentPage.breadCrumbList.RemoveAt(i);
                        }
                    }
                    AddContextbreadcrumb(cdashBoard.Title, cdashBoard.Name);
                    // Clearing newReport here means the next Reports selection or notification
                    // load builds a new reports page.
                    newReport = null;
                    if (_parentPage != null)
                    {
                        _parentPage.RefreshVisibility.RefreshForDashboardVisibility = Visibility.Visible;
                    }
                    // On the dashboard the back control follows bls.CanGoBack. For every other
                    // page it stays Visible, as set just before the try.
                    if (_parentPage.bls.CanGoBack)
                    {
                        _parentPage.BackControl.BrowseBackVisibility = Visibility.Visible;
                    }
                    else
                    {
                        _parentPage.BackControl.BrowseBackVisibility = Visibility.Collapsed;
                    }

                }
                else if (e.Content is AuditSettings)
                {
                    contextListBox.SelectedIndex = 1;
                    AuditSettings auditSetting = e.Content as AuditSettings;
                    if (_parentPage.breadCrumbList.Count > 2)
                    {
                        for (int i = 2; i < _parentPage.breadCrumbList.Count; i--, i++)
                        {
                            _parentPage.breadCrumbList.RemoveAt(i);

                        }
                    }
                    AddContextbreadcrumb(auditSetting.Title, auditSetting.Name);
                }
                else if (e.Content is NewReport)
                {
                    contextListBox.SelectedIndex = 2;
                    NewReport reports = e.Content as NewReport;
                    AddContextbreadcrumb(reports.Title, reports.Name);
                    // AddContextbreadcrumb runs first, so the Reports crumb exists before
                    // AddBreadcrumb strips the other listed titles.
                    AddBreadcrumb(reports.Title);
                }
                else if (e.Content is HistoryPage)
                {
                    contextListBox.SelectedIndex = 3;
                    HistoryPage history = e.Content as HistoryPage;
                    if (_parentPage.breadCrumbList.Count > 2)
                    {
                        for (int i = 2; i < _parentPage.breadCrumbList.Count; i--, i++)
                        {
                            _parentPage.breadCrumbList.RemoveAt(i);
                        }
                    }
                    AddContextbreadcrumb(history.Title, history.Name);
                    AddBreadcrumb(history.Title);
                    // Going through null before index 0 guarantees a selection change on every
                    // visit, even when index 0 was already selected.
                    history.historyFilter.SelectedItem = null;
                    history.historyFilter.SelectedIndex = 0;
                }
                else if (e.Content is ManageScheduleJobs)
                {
                    contextListBox.SelectedIndex = 4;
                    ManageScheduleJobs job = e.Content as ManageScheduleJobs;
                    if (_parentPage.breadCrumbList.Count > 2)
                    {
                        for (int i = 2; i < _parentPage.breadCrumbList.Count; i--, i++)
                        {
                            _parentPage.breadCrumbList.RemoveAt(i);
                        }
                    }
                    AddContextbreadcrumb(job.Title, job.Name);
                    AddBreadcrumb(job.Title);
                }
                else if (e.Content is TaskBoard)
                {
                    // TaskBoard is menu index 5, matching contextListBox_SelectionChanged.
                    contextListBox.SelectedIndex = 5;
                    TaskBoard taskbboard = e.Content as TaskBoard;
                    if (_parentPage.breadCrumbList.Count > 2)
                    {
                        for (int i = 2; i < _parentPage.breadCrumbList.Count; i--, i++)
                        {
                            _parentPage.breadCrumbList.RemoveAt(i);
                        }
                    }
                    AddContextbreadcrumb(taskbboard.Title, taskbboard.Name);
                    AddBreadcrumb(taskbboard.Title);
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "contextFrame_Navigated", exc.Message);
            }
        }

        private void btnQuickShow_Click(object sender, RoutedEventArgs e)
        {

        }

        /// <summary>
        /// Returns to the dashboard instance held by the main window's active context page, which
        /// is not necessarily this page's own.
        /// </summary>
        private void backButton_Click(object sender, RoutedEventArgs e)
        {
            contextFrame.Navigate(_parentPage.activeContextPage.cDashborad);
            backButton.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Leaves the site context: bls navigates to allReports, and allReports' main frame is
        /// reset to its start page.
        /// </summary>
        private void browseBack_Click(object sender, RoutedEventArgs e)
        {
            _parentPage.bls.Navigate(_parentPage.allReports);
            _parentPage.allReports.mainFrame.NavigationService.Navigate(_parentPage.allReports.startPge);
        }

        /// <summary>
        /// Sign-out cuts the trail to its first crumb with the fixed-index loop (i stays 1) and
        /// returns to allReports. Switch user sends allReports' main frame to its connect agent and
        /// resets that agent's inner frame to its conn page. Names other than these four do
        /// nothing, and a null selection throws and is logged.
        /// </summary>
        private void userOptions_SelectionChanged_1(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                MenuItem item = userOptions.SelectedItem as MenuItem;
                if (item.Name.ToString() == "Logout" || item.Name.ToString() == "SignOut")
                {
                    if (_parentPage.breadCrumbList.Count >= 1)
                    {
                        for (int i = 1; i < _parentPage.breadCrumbList.Count; i--, i++)
                        {
                            _parentPage.breadCrumbList.RemoveAt(i);
                        }
                    }
                    _parentPage.bls.Navigate(_parentPage.allReports);
                }
                else if (item.Name.ToString() == "Reconnect" || item.Name.ToString() == "Switch user")
                {
                    _parentPage.allReports.mainFrame.NavigationService.Navigate(_parentPage.allReports.mainagent);
                    _parentPage.allReports.mainagent.connectFrame.NavigationService.Navigate(_parentPage.allReports.mainagent.conn);
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "userOptions_SelectionChanged", exc.Message);
            }
        }

        private void btnQuickHide_Click(object sender, RoutedEventArgs e)
        {

        }

        /// <summary>
        /// Loads quick launch settings with CreateInstance(false). When that returns null, it
        /// points QuickLaunch._filePath at the config folder and calls CreateInstance(true).
        /// </summary>
        private void RestoreQuickLaunch()
        {
            try
            {
                string directoryPath = TaskManagerBase.ConfigFolderPath;
                _quickLaunch = QuickLaunch.CreateInstance(false);

                if (_quickLaunch == null)
                {
                    string filePath = TaskManagerBase.ConfigFolderPath;
                    QuickLaunch._filePath = filePath;
                    _quickLaunch = QuickLaunch.CreateInstance(true);
                }
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "QuickLaunchLoad", exp.Message);

            }
        }

        /// <summary>
        /// Unchecking quick launch removes the saved QuickLaunch.xml from the config folder. A
        /// missing file is skipped, and delete failures are logged.
        /// </summary>
        private void chboxQuickLaunch_Unchecked(object sender, RoutedEventArgs e)
        {
            try
            {
                string directoryPath = TaskManagerBase.ConfigFolderPath;
                if (File.Exists(directoryPath + "\\QuickLaunch.xml"))

                {
                    File.Delete(directoryPath + "\\QuickLaunch.xml");
                }
            }
            catch (Exception exp)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "chboxQuickLaunch_Unchecked", exp.Message);
            }
        }

        private void contextMenuBorder_MouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
        {
            checkBorderVisiblity(true);
        }

        private void contextMenuBorder_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            checkBorderVisiblity(false);
        }

        /// <summary>
        /// Toggles the menu width over 150 ms. An ActualWidth of exactly 45 animates to 170, and
        /// any other width, including a value in mid-animation, animates to 45. For example,
        /// hovering at 45 gives 170 and leaving at 170 gives 45. flag does not choose the
        /// direction; on leave (false) it also collapses the selected item's sub-menu.
        /// </summary>
        private void checkBorderVisiblity(bool flag)
        {
            try
            {
                int size = 0;

                if (menuBorder.ActualWidth == 45)
                    size = 170;
                else
                    size = 45;

                DoubleAnimation da = new DoubleAnimation();
                da.To = size;
                da.Duration = new Duration(TimeSpan.FromMilliseconds(150));
                Storyboard.SetTarget(da, menuBorder);
                Storyboard.SetTargetProperty(da, new PropertyPath(FrameworkElement.WidthProperty));
                Storyboard storyboard = new Storyboard();
                storyboard.Children.Add(da);
                // Starting the storyboard on menuBorder animates its Width. The held end value
                // then stays in effect over any Width set locally.
                storyboard.Begin(menuBorder);

                MetroMenuItem item = contextListBox.SelectedItem as MetroMenuItem;
                if (item != null && !flag)
                {
                    item.MenuItem = "Collapsed";
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "checkBorderVisiblity", exc.Message);
            }
        }

        /// <summary>
        /// Fires before the list box handles the press, so SelectedItem is still the entry selected
        /// before this click. Clicking the already-selected entry therefore navigates again, which
        /// SelectionChanged would not report. Dashboard and audit settings have no case here, and a
        /// null selection throws and is logged.
        /// </summary>
        private void contextListBox_PreviewMouseDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            try
            {
                MetroMenuItem item = contextListBox.SelectedItem as MetroMenuItem;
                MetroMenuItem mitem;
                switch (item.Title)
                {
                    case "Reports":
                        mitem = contextListBox.SelectedItem as MetroMenuItem;
                        if (currentTask != null)
                        {
                            currentTask.SourceSite.URL = mainpage.SearchUrlBox.Text;
                            currentTask.SourceSite.UserId = mainpage.userID.ToString();
                        }

                        // Unlike SelectionChanged, this path navigates to the existing newReport
                        // even while a ViewReport is shown.
                        if (!(contextFrame.Content is ViewReport))
                            newReport = new NewReport(mainpage, currentTask);

                        contextFrame.Navigate(newReport);
                        mitem.MenuItem = "Visible";

                        break;
                    case "History":

                        if (historypage == null)
                            historypage = new HistoryPage(mainpage);

                        contextFrame.Navigate(historypage);

                        break;
                    case "Scheduled Reports":

                        if (jobsettings == null)
                            jobsettings = new ManageScheduleJobs(mainpage);

                        contextFrame.Navigate(jobsettings);
                        break;
                    case "Task Status":

                        if (taskBoard == null)
                            taskBoard = new TaskBoard(mainpage);
                        contextFrame.Navigate(taskBoard);

                        break;
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "contextListBox_PreviewMouseDown", exc.Message);
            }
        }

        /// <summary>
        /// Opens ChangeSiteCollection as a modal dialog owned by the main window, passing this page
        /// to it. ShowDialog blocks until the dialog closes.
        /// </summary>
        private void changeUser_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Home _mainPage = Application.Current.MainWindow as Home;
                ChangeSiteCollection midasLogin = new ChangeSiteCollection(this);
                midasLogin.Owner = _mainPage;
                midasLogin.Activate();
                midasLogin.ShowDialog();
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "changeUser_Click", exc.Message);
            }
        }

        /// <summary>
        /// Same width toggle as contextMenuBorder_MouseEnter and contextMenuBorder_MouseLeave, with
        /// RoutedEventArgs handler signatures.
        /// </summary>
        private void menuBorder_MouseEnter(object sender, RoutedEventArgs e)
        {
            checkBorderVisiblity(true);
        }

        private void menuBorder_MouseLeave(object sender, RoutedEventArgs e)
        {
            checkBorderVisiblity(false);
        }
    }
}
