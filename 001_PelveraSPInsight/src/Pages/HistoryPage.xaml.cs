/*
 * Hosts the history area: a side menu whose three entries switch an inner frame between a history
 * details page, a result view and an activity error log. All three pages are created once in the
 * constructor and then reused. Frame navigation events keep the menu selection, the main window's
 * breadcrumb list and some main-window panels in step with the page shown, whether or not the menu
 * started the navigation. The main window is looked up as Home at construction, and most handlers
 * reach shared controls through it.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core;
using static Pelvera.Windows.Application.Logging.ErrorLog;
using System.Windows.Navigation;
using Pelvera.SPInsight.UserControls;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for HistoryPage.xaml
    /// </summary>
    public partial class HistoryPage : Page
    {
        ConnectAgent _agent;
        ListBoxHistoryModel _lisboxModel;
        ActivityErrorLog _errorlog;
        ManageScheduleJobs _manageScheduleJobs;
        Home _home;
        internal HistoryDetails _HistoryDetails;
        internal ViewResult _viewResult;

        /// <summary>
        /// Read only when the result view arrives and no ListBoxHistoryModel was given; while it is
        /// null, the task name fields are left untouched.
        /// </summary>
        internal HistoryCollectionModel selectedItem { get; set; }

        public HistoryPage(ConnectAgent agent)
        {
            InitializeComponent();
            _agent = agent;
            MetroMenu menu = new MetroMenu("History");
            menuListBox.DataContext = menu;
            _HistoryDetails = new HistoryDetails(this);
            _viewResult = new ViewResult(_HistoryDetails);
            _errorlog = new ActivityErrorLog();
            _home = System.Windows.Application.Current.MainWindow as Home;
        }

        /// <summary>
        /// Keeping the model changes how the result view is labelled: HistoryFrame_Navigated then
        /// takes the task name from this model instead of from selectedItem.
        /// </summary>
        public HistoryPage(ConnectAgent agent, ListBoxHistoryModel model)
        {
            InitializeComponent();
            _agent = agent;
            MetroMenu menu = new MetroMenu("History");
            menuListBox.DataContext = menu;
            _lisboxModel = model;
            _HistoryDetails = new HistoryDetails(this);
            _viewResult = new ViewResult(_HistoryDetails, model);
            _errorlog = new ActivityErrorLog();
            _home = System.Windows.Application.Current.MainWindow as Home;
        }

        /// <summary>
        /// Maps menu positions to the cached pages: 0 shows details, 1 the result view and 2 the
        /// error log. Any other index, such as -1 when nothing is selected, leaves the frame as it
        /// is.
        /// </summary>
        private void menuListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (menuListBox.SelectedIndex == 0)
            {
                HistoryFrame.Navigate(_HistoryDetails);
            }
            else if (menuListBox.SelectedIndex == 1)
            {
                HistoryFrame.Navigate(_viewResult);
            }
            else if (menuListBox.SelectedIndex == 2)
            {
                HistoryFrame.Navigate(_errorlog);
            }                        
        }
        
        /// <summary>
        /// Sets SelectedIndex to match the page that arrived, so navigation that did not start from
        /// the menu still highlights the right entry; when the index already matches, no selection
        /// change is raised.
        /// </summary>
        private void HistoryFrame_Navigated(object sender, NavigationEventArgs e)
        {
            try
            {
                if (e.Content is HistoryDetails)
                {
                    menuListBox.SelectedIndex = 0;
                    _home.connectAgent.schedulejobs.Visibility = Visibility.Collapsed;
                    _home.welcomeList.Visibility = Visibility.Collapsed;
                    NavigatebreadCrumb(_HistoryDetails.Title, _HistoryDetails.Name);
                }
                if (e.Content is ActivityErrorLog)
                {
                    menuListBox.SelectedIndex = 2;
                    _home.connectAgent.schedulejobs.Visibility = Visibility.Collapsed;
                    _home.welcomeList.Visibility = Visibility.Collapsed;
                    NavigatebreadCrumb(_errorlog.Title, _errorlog.Name);
                }
                else if (e.Content is ViewResult)
                {
                    menuListBox.SelectedIndex = 1;
                    if (_lisboxModel != null) _home.connectAgent.taskName.Text = _lisboxModel.TaskName;
                    else
                    {
                        HistoryCollectionModel selected = selectedItem;
                        if (selected != null)
                        {
                            _home.connectAgent.taskName.Text = selected.ReportName;
                            _viewResult.taskName.Text = selectedItem.ReportName;
                            _viewResult.title.Text = "History";
                            _viewResult.resultGrid.RowDefinitions[0].Height = new GridLength(30, GridUnitType.Auto);
                        }
                    }
                    NavigatebreadCrumb(_viewResult.Title, _viewResult.Name);
                }
            }
            catch (Exception ex)
            {
                // Failures, for example when the main window is not a Home and _home is null, are
                // only logged, so the page is still shown but breadcrumbs and panels stay
                // unchanged.
                ActiveErrorLogWriter.WriteToLog("HistoryPage", "HistoryFrame_Navigated", ex.Message);
            }
        }

        /// <summary>
        /// Adds a breadcrumb only when no entry with the same Title exists, so revisiting a page
        /// does not stack duplicates; a different Name under an existing Title is ignored.
        /// </summary>
        private void NavigatebreadCrumb(string pageName, string Name)
        {
            var Title = pageName;
            BreadcrumbModel b = new BreadcrumbModel { Title = Title, Name = Name, Tag = "Collapsed" };
            var query = from m in _home.breadCrumbList where m.Title == Title select m;
            var model = query.FirstOrDefault();
            if (model == null)
            {
                _home.breadCrumbList.Add(b);
            }
        }
        private void HistoryFrame_Navigating(object sender, NavigatingCancelEventArgs e)
        {
            try
            {
                if ((e.Content is HistoryDetails) || (e.Content is ViewResult) || (e.Content is ActivityErrorLog))
                {
                    // Trims the breadcrumb list to its first three entries before any of the three
                    // history pages loads. Because i is decremented after each RemoveAt, the loop
                    // keeps removing at index 3: with five entries it removes twice and leaves
                    // three.
                    if (_home.breadCrumbList.Count >= 3)
                    {
                        for (int i = 3; i < _home.breadCrumbList.Count; i++)
                        {
                            _home.breadCrumbList.RemoveAt(i);
                            i--;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("HistoryPage", "HistoryFrame_Navigating", ex.Message);
            }
        }

        /// <summary>
        /// Navigates through the main window's connect agent, targeting the HistoryFrame and
        /// details page of the HistoryPage held as frmMain, which need not be this instance.
        /// </summary>
        private void ViewResult_BackClick(object sender, RoutedEventArgs e)
        {
            if (_home != null) _home.connectAgent.frmMain.HistoryFrame.Navigate(_home.connectAgent.frmMain._HistoryDetails);
        }
    }
}
