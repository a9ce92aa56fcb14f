/*
 * Drives the home screen: a collapsible side menu whose selection switches an inner frame between
 * a welcome page, settings and a notification center, each created on first use and then reused.
 * On first load it also prepares the main window's shared notification collections and turns tasks
 * recorded as still running into in-progress entries of the notification pane. Before a page
 * changes, navigation events trim the main window's breadcrumb trail to two entries. After the
 * change, they sync the menu selection and breadcrumbs with the page shown. Hovering over or
 * clicking the expand controls animates the menu panel between a folded and an open width.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Navigation;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.UserControls;
using static Pelvera.Windows.Application.Logging.ErrorLog;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for HomeMain.xaml
    /// </summary>
    public partial class HomeMain : Page
    {
        /// <summary>
        /// Main window, resolved in HomeMain_Loaded or, if a selection change comes first, in
        /// agentListBox_SelectionChanged; most handlers reach shared state through it.
        /// </summary>
        Home _home;
        WelcomePage _welcomePage;
        Settings _settings;
        Connect _connect;
        LiveCompare _liveCompare;
        internal LiveCompareSettings liveCompareSettings;
        NotificationCenterPage _notificationPage;
        TaskBoard _taskBoard;
        
        public HomeMain()
        {
            InitializeComponent();
            // Setup waits for Loaded because it needs Application.Current.MainWindow as Home and
            // the named controls of this page.
            this.Loaded += HomeMain_Loaded;
            
        }

        void HomeMain_Loaded(object sender, RoutedEventArgs e)
        {
            _home = System.Windows.Application.Current.MainWindow as Home;
            _home.menu = new MetroMenu("Home");
            _welcomePage = new WelcomePage(this);
            _notificationPage = new NotificationCenterPage();
            // Saved notifications are loaded into the page only when the main window has the
            // notification center turned on.
            if (_home.isNotifyCenterEnabled)
            {
                _notificationPage.LoadNotification();
            }
            // These collections are created here and owned by the main window; the counters among
            // them receive their starting entries further down.
            _home.NotificationCenter = new ObservableCollection<NotificationCenter>();
            _home.NotifyCenterCount = new ObservableCollection<NotificationStatus>();
            _home.NotifyPane = new ObservableCollection<NotificationStatusPane>();

            var runningTasksFilePath = "";
            // Path.Combine with a single argument returns it unchanged, so the result is the
            // settings folder followed by a backslash and CurrentRunningTaskDetails.xml.
            runningTasksFilePath = Path.Combine(TaskManagerBase.SettingsFolderPath);
            runningTasksFilePath += @"\CurrentRunningTaskDetails.xml";
            RunningTasksDetails _currentTasks = null;
            // CreateInstance is passed false when the running-task file exists and true when it
            // does not; the returned object's TasksDetailsList is read either way.
            if (File.Exists(runningTasksFilePath))
            {
               
                _currentTasks = RunningTasksDetails.CreateInstance(false);
                
            }
            else
            {
                _currentTasks = RunningTasksDetails.CreateInstance(true);
            }

            if(_currentTasks.TasksDetailsList.Count> 0)
            {
                // Each recorded task becomes a marquee pane entry at full progress with a waiting
                // status, carrying both the task name and the original task name. The stored
                // reportType number is cast to ReportType as it is.
                foreach(RunningTasksDetails.RunningTasksDetailsClass eachTask in _currentTasks.TasksDetailsList)
                {
                    NotificationStatusPane notificationStatus = new NotificationStatusPane();
                    notificationStatus.IsMarquee = true;
                    notificationStatus.ProgressValue = 100;
                    notificationStatus.ReportName = eachTask.taskName;
                    notificationStatus.ReportType = (ReportType)eachTask.reportType;
                    notificationStatus.ReportStatus = "Report is getting ready...";
                    notificationStatus.Category = eachTask.category;
                    notificationStatus.TaskName = eachTask.originalTaskName;
                    _home.NotifyPane.Add(notificationStatus);
                }
            }
            // The notifier and the notification-center counter each start with one hidden entry at
            // a count of zero.
            _home.Notifier = new ObservableCollection<NotificationStatus>();
            NotificationStatus notifyStatus = new NotificationStatus();
            notifyStatus.Visible = Visibility.Collapsed;
            notifyStatus.TaskCount = 0;
            _home.Notifier.Add(notifyStatus);
            NotificationStatus notifyCenter = new NotificationStatus();
            notifyCenter.Visible = Visibility.Collapsed;
            notifyCenter.TaskCount = 0;
            _home.NotifyCenterCount.Add(notifyCenter);
            _notificationPage.recentTaskProgressBar.DataContext = _home.NotificationCenter;
            agentListBox.DataContext = _home.menu;
            // Selecting index 0 raises agentListBox_SelectionChanged, which shows the welcome page
            // in HomeFrame.
            agentListBox.SelectedIndex = 0;
            
            // The frame handlers are attached only here, so they are wired once along with the
            // rest of this setup.
            HomeFrame.Navigating += new NavigatingCancelEventHandler(HomeFrame_Navigating);
            HomeFrame.Navigated += new NavigatedEventHandler(frmMain_Navigated);
            // Unsubscribing makes the setup run only once. Loaded can fire again when the page is
            // shown again, and a second run would replace the notification collections and attach
            // the frame handlers twice.
            this.Loaded -= HomeMain_Loaded;

        }

        /// <summary>
        /// Cuts the breadcrumb trail to its first two entries before HomeFrame changes page.
        /// RemoveAt followed by i-- keeps removing at index 2: four entries lose two and leave two.
        /// </summary>
        private void HomeFrame_Navigating(object sender, NavigatingCancelEventArgs e)
        {
            if ((_home != null) && _home.breadCrumbList.Count > 2)
            {
                for (int i = 2; i < _home.breadCrumbList.Count; i++)
                {
                    _home.breadCrumbList.RemoveAt(i);
                    i--;
                }
            }
        }
        /// <summary>
        /// Browse Back Click event
        /// </summary>
        private void frmMain_BrowseBackClick(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Keeps the menu selection and breadcrumbs in step with the page that arrived, including
        /// arrivals not started from the menu. For each page, its breadcrumb is added through the
        /// main window, and then the main window's RemoveBreadcrumb is called with the same title.
        /// LiveCompare has no menu entry here, so only its breadcrumb is updated. The welcome list
        /// is hidden only for the welcome page and settings.
        /// </summary>
        void frmMain_Navigated(object sender, NavigationEventArgs e)
        {
            if (e.Content is WelcomePage)
            {
                agentListBox.SelectedIndex = 0;               
                WelcomePage wp=e.Content as WelcomePage;   
                _home.AddBreadcrumb(wp.Title, wp.Name);
                _home.RemoveBreadcrumb(wp.Title);
                _home.welcomeList.Visibility = Visibility.Collapsed;
            }
            else if (e.Content is Settings)
            {
                agentListBox.SelectedIndex =1;
                Settings s = e.Content as Settings;
                _home.AddBreadcrumb(s.Title, s.Name);
                _home.RemoveBreadcrumb(s.Title);
                _home.welcomeList.Visibility = Visibility.Collapsed;
            }
            else if (e.Content is LiveCompare)
            {
                LiveCompare lc = e.Content as LiveCompare;
                _home.AddBreadcrumb(lc.Title, lc.Name);
                _home.RemoveBreadcrumb(lc.Title);
            }
            else if (e.Content is NotificationCenterPage)
            {
                agentListBox.SelectedIndex = 2;
                NotificationCenterPage nc = e.Content as NotificationCenterPage;
                _home.AddBreadcrumb(nc.Title, nc.Name);
                _home.RemoveBreadcrumb(nc.Title);
            }
        }       

        private void NavigatebreadCrumb(string pageName, string Name)
        {
            var Title = pageName;
            BreadcrumbModel b = new BreadcrumbModel { Title = Title, Name = Name, Tag = "Visible" };
            var query = from m in _home.breadCrumbList where m.Title == Title select m;
            var model = query.FirstOrDefault();
            if (model == null)
            {
                _home.breadCrumbList.Add(b);
            }
        }
        private void RemoveBreadcrumb(string pageTitle)
        {
            string[] PageList = {"Home","Live Comparison", "Dashboard", "Settings", "Connect", "SQL Settings", "SharePoint Settings", "Select Site", "Context", "Connect Sites/Lists" , "Notification Center", "About", "Help" };
            foreach (string PageTitle in PageList)
            {
                if (PageTitle != pageTitle)
                {
                    var model = _home.breadCrumbList.Where(m => m.Title == PageTitle).FirstOrDefault();
                    if (model != null)
                        _home.breadCrumbList.Remove(model);
                }
            }
        }

        private void agentListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
                // Runs on every menu change, including the one HomeMain_Loaded triggers, and each
                // branch reuses the cached page so its state survives switching. Any failure, such
                // as no selected item or an empty breadcrumb list, is logged rather than thrown.
                try
                {
                    if (_home == null)
                    {
                        // The selection can change before HomeMain_Loaded has run, so the main
                        // window is looked up here as well.
                        _home = System.Windows.Application.Current.MainWindow as Home;
                    }
                    var menuItem = agentListBox.SelectedItem as MetroMenuItem;
                    if (agentListBox.SelectedIndex == 0)
                    {
                        if (_welcomePage == null)
                        {
                            _welcomePage = new WelcomePage(this);
                        }
                        // Only the welcome page shows the first breadcrumb and hides the back
                        // button; settings and the notification center hide that breadcrumb and
                        // show the back button instead.
                        HomeFrame.Navigate(_welcomePage);
                        menuItem.MenuItem = "Collapsed";
                        _home.breadCrumbList[0].Tag = "Collapsed";
                        _home.breadCrumbList[0].ItemVisibility = Visibility.Visible;
                        _home.BackControl.BrowseBackVisibility = Visibility.Collapsed;
                    }
                    else if (agentListBox.SelectedIndex == 1)
                    {
                        if (_settings == null)
                        {
                            _settings = new Settings();
                        }
                        HomeFrame.Navigate(_settings);
                        menuItem.MenuItem = "Collapsed";
                        _home.breadCrumbList[0].ItemVisibility = Visibility.Collapsed;
                        _home.BackControl.BrowseBackVisibility = Visibility.Visible;
                    }
                    else if (agentListBox.SelectedIndex == 2)
                    {
                        // Notification page failures are logged under a different source name from
                        // the outer handler's, so the two can be told apart in the log.
                        try
                        {
                            if (_notificationPage == null)
                            {
                                _notificationPage = new NotificationCenterPage();
                            }
                            HomeFrame.Navigate(_notificationPage);
                            menuItem.MenuItem = "Collapsed";
                            _home.breadCrumbList[0].ItemVisibility = Visibility.Collapsed;
                            _home.BackControl.BrowseBackVisibility = Visibility.Visible;
                        }
                        catch (Exception ex)
                        {

                            ActiveErrorLogWriter.WriteToLog("HomeMainmenu", "agentListBox_SelectionChanged", ex.Message);
                        }
                    }
                }
                catch (Exception ex)
                {
                    ActiveErrorLogWriter.WriteToLog("HomeMainMenu", "agentListBox_SelectionChanged()", ex.Message);
                }            
        }

        private void expandButton_MouseEnter(object sender, MouseEventArgs e)
        {
            // 170 is the open width of the menu panel; 45, used by the fold handlers, is its
            // folded width.
            Navigation(true, 170); 
        }

        /// <summary>
        /// Animates menuContent's Width to length over 150 ms with a storyboard begun on
        /// menuContent, so a new call takes over from one still running. When folding, the selected
        /// menu item's MenuItem is set to Collapsed; when opening, it is left as it is.
        /// </summary>
        private void Navigation(bool show, int length)
        {
            DoubleAnimation widthAnimation = new DoubleAnimation();
            widthAnimation.To = length;
            widthAnimation.Duration = new Duration(TimeSpan.FromMilliseconds(150));
            Storyboard.SetTarget(widthAnimation, menuContent);
            Storyboard.SetTargetProperty(widthAnimation, new PropertyPath(Control.WidthProperty));
            Storyboard storyboard = new Storyboard();
            storyboard.Children.Add(widthAnimation);
            storyboard.Begin(menuContent);
            {               
                var menuItem = agentListBox.SelectedItem as MetroMenuItem;
                if (!show)
                    menuItem.MenuItem = "Collapsed";
            }
        }

        private void expandButton_MouseLeave(object sender, MouseEventArgs e)
        {
            Navigation(false, 45);
        }

        private void expandButton_MouseLeftButtonDown(object sender, RoutedEventArgs e)
        {
            // A click folds the panel the same way the mouse leaving does.
            Navigation(false, 45);
        }

        private void homeExpandFold_Click(object sender, RoutedEventArgs e)
        {
            Navigation(true, 170);
        }

        private void controlPage_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {

        }
    }
}
