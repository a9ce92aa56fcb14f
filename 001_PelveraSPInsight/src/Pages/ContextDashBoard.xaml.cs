/*
 * A dashboard page that shows site collection counts and four charts (page hits, top visitors,
 * site collection size and quota), read from SQL tables through the connection string from
 * DBConnectionString. The constructor subscribes three handlers to the event source taken from
 * ChartCore, so nothing loads until that source raises its events. Each chart loader runs on a
 * background task: an awaited dispatcher call shows a loading panel and fetches the
 * DashBoardViewModel from DataContext, then the rows are read into the view model's collections,
 * then a second dispatcher call hides the panel and shows the chart. The click handlers switch the
 * Home main window to its reports tab, build a fresh report page, preselect a criteria item and
 * call its SelectionChanged. Some of them also hand a per-report refresh flag from Home to that
 * call and then clear the flag.
 */
using System;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.ProcessManagement;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.ViewModel;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Data.SqlClient;
using System.Data;
using System.Threading.Tasks;
using Pelvera.SPInsight.Resources;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ContextDashBoard.xaml
    /// </summary>
    public partial class ContextDashBoard : Page
    {
        /// <summary>
        /// Created in the constructor; its LineChartCore is the only event source this page listens
        /// to.
        /// </summary>
        internal ChartCore _chartCore;
        internal ChartCoreUpdateEventSource _eventSource;
        ConnectAgent _connectAgent;
        internal Home _home;
        internal bool IsLoadNeeded;

        /// <summary>
        /// The agent is kept only so the click handlers can pass it to the report pages they
        /// create.
        /// </summary>
        public ContextDashBoard(ConnectAgent connectAgent)
        {
            InitializeComponent();
            _connectAgent = connectAgent;
            this._chartCore = new ChartCore();
            this._eventSource = this._chartCore.LineChartCore;
            // Each of the three events maps to one handler: line chart, pie charts with counts,
            // and top users.
            this._eventSource.ChartUpdater += new ChartCoreValueUpdater(_eventSource_ChartUpdater);
            this._eventSource.PieChartUpdater += new ChartCoreValueUpdater(_eventSource_PieChartUpdater);
            this._eventSource.UsersDataUpdater += new ChartCoreValueUpdater(_eventSource_UsersDataUpdater);
        }

        /// <summary>
        /// Starts three loads. UpdateSiteCollectionInfo is async void, so it opens its connection
        /// and runs its query on this thread, then returns at its first await. The two pie loaders
        /// only start background tasks and return at once. The catch here therefore sees only
        /// failures raised before those points, and the two loaders log their own later failures.
        /// </summary>
        void _eventSource_PieChartUpdater(object sender, LineChartUpdateEventArgs e)
        {
            try
            {
                UpdateSiteCollectionInfo();
                GetPieChartData();

                GetPieChartForQuotaData();

            }
            catch (Exception ex)
            {
                // Only the exception message is logged; the handler then returns and the event
                // source goes on.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "eventSource_PieChartUpdater()", ex.Message);

            }
        }

        /// <summary>
        /// Fills the top visitors bar chart from TopUsersAndSites. The task is not awaited, so only
        /// a failure while starting it reaches the outer catch; errors inside the lambda stay on
        /// the task.
        /// </summary>
        void _eventSource_UsersDataUpdater(object sender, LineChartUpdateEventArgs e)
        {
            try
            {
                // Captured by the lambda and assigned on the UI thread, because DataContext
                // belongs to that thread.
                DashBoardViewModel dashBoardViewModel = null;
                Task.Run(async () =>
                {
                    // Awaiting the dispatcher operation ensures dashBoardViewModel is set before
                    // any row is added to it. If DataContext is not a DashBoardViewModel it stays
                    // null, and every Add then throws into the per-row catch.
                    await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    BarChartPanelForTopVisits.Visibility = Visibility.Visible;
                                    barChartForTopVisits.Visibility = Visibility.Collapsed;
                                    dashBoardViewModel = this.DataContext as DashBoardViewModel;

                                }));


                    DBConnectionString dbConnection = new DBConnectionString();
                    string connectionString = dbConnection.GetConnectionString();
                    SqlConnection connection = new SqlConnection(connectionString);
                    connection.Open();
                    // Columns are read by position: 1 login name, 2 visit count, 3 display name, 4
                    // email. The table's column order must match.
                    SqlCommand cmd = new SqlCommand("Select * from TopUsersAndSites", connection);
                    var reader = cmd.ExecuteReader();

                    while (reader.Read())
                    {

                        // A per-row try lets one bad row be logged and skipped while the loop goes
                        // on to the next. GetString throws on a NULL column, so a row with a NULL
                        // name or email is dropped rather than shown.
                        try
                        {
                            UserContribution item = new UserContribution();
                            item.DisplayName = reader.GetString(3).ToString();
                            item.EmailId = reader.GetString(4).ToString();
                            // Only an empty string gets the placeholder; a NULL email has already
                            // failed in GetString above.
                            if (item.EmailId == "")
                            {
                                item.EmailId = "No email id";
                            }
                            item.LoginName = reader.GetString(1).ToString();
                            // Convert.ToInt32 accepts any numeric column type or numeric text, so
                            // the count column need not be int.
                            item.TopVisits = Convert.ToInt32(reader.GetValue(2));
                            dashBoardViewModel.BarChartForTopVisits.Add(item);
                        }
                        catch (Exception exception)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "GetLineChartData", exception.Message);
                        }
                    }
                    // The reader is closed before the connection. Neither is reached if
                    // ExecuteReader or Open throws, since those failures leave the lambda.
                    reader.Close();
                    connection.Close();
                    // Runs after all rows are in, so the chart becomes visible only once the
                    // collection is filled.
                    await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        dashBoardViewModel.ChartTitleForTopVisits = "Top 5 Visitors";
                        dashBoardViewModel.ChartSubTitleForPageHits = "Last 24 hours";
                        BarChartPanelForTopVisits.Visibility = Visibility.Collapsed;
                        barChartForTopVisits.Visibility = Visibility.Visible;
                    }));
                });
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "eventSource_UsersDataUpdater()", ex.Message);

            }

        }

        /// <summary>
        /// GetLineChartData starts its own task and logs its own failures, so this catch only
        /// covers starting it.
        /// </summary>
        void _eventSource_ChartUpdater(object sender, LineChartUpdateEventArgs e)
        {
            try
            {
                GetLineChartData();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "eventSource_ChartUpdater()", ex.Message);
            }
        }

        /// <summary>
        /// Casts the application's main window to Home and hides its status image once this page
        /// has loaded; the reference is kept in _home.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            _home = System.Windows.Application.Current.MainWindow as Home;
            _home.statusImage.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Fills the page hits column chart with hourly hit totals from LineChartData. The method
        /// returns at once, and the chart is swapped in later by the background task.
        /// </summary>
        public void GetLineChartData()
        {
            DashBoardViewModel dashBoardViewModel = null;

            Task.Run(async () =>
            {
                try
                {
                    // Awaited so dashBoardViewModel is read on the UI thread before the query
                    // runs.
                    await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                   {

                                       ColumnChartPanelForPageHits.Visibility = Visibility.Visible;
                                       ColumnChartForPageHits.Visibility = Visibility.Collapsed;
                                       dashBoardViewModel = this.DataContext as DashBoardViewModel; ;
                                   }));
                    DBConnectionString dbConnection = new DBConnectionString();
                    string connectionString = dbConnection.GetConnectionString();
                    SqlDataAdapter dataAdapter = new SqlDataAdapter();
                    DataTable fillSet = new DataTable();
                    SqlConnection connection = new SqlConnection(connectionString);
                    connection.Open();

                    SqlCommand countCommand = new SqlCommand("select count(hours) from LineChartData", connection);
                    int totalRowCount = (Int32)countCommand.ExecuteScalar();
                    if (totalRowCount >= 24)
                    {
                        totalRowCount = 24;
                    }

                    // Sums hits for each hours label and orders the groups by the lowest Id in
                    // each. For example, rows (Id 1, "10 AM", 3), (Id 2, "11 AM", 5) and (Id 3,
                    // "10 AM", 2) give "10 AM" = 5 first, then "11 AM" = 5.
                    dataAdapter = new SqlDataAdapter("select [hours],sum(hits) from LineChartData  group by [hours]  order by min(Id)", connection);
                    SqlCommandBuilder commandBuilder = new SqlCommandBuilder(dataAdapter);

                    dataAdapter.InsertCommand = commandBuilder.GetInsertCommand();
                    dataAdapter.Fill(fillSet);
                    if (fillSet.Rows.Count > 0)
                    {
                        foreach (DataRow row in fillSet.Rows)
                        {
                            // The hours column is cast straight to string, so a non-text column
                            // throws. The outer catch then logs the error, and the loading panel
                            // stays visible because the swap below is never reached.
                            dashBoardViewModel.PieChartForPageHits.Add(new ColumnChartNotification { Name = (string)row[0], Size = Convert.ToInt32(row[1]) });
                        }
                    }
                    connection.Close();
                    await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                           {
                               dashBoardViewModel.ChartTitleForPageHits = "Page Hits";
                               // The subtitle spans yesterday's date to today's in the current
                               // culture's short date format.
                               dashBoardViewModel.ChartSubTitleForPageHits = "From " + DateTime.Now.Date.AddDays(-1).ToShortDateString() + " - " + DateTime.Now.Date.ToShortDateString();
                               ColumnChartPanelForPageHits.Visibility = Visibility.Collapsed;
                               ColumnChartForPageHits.Visibility = Visibility.Visible;
                           }));
                }
                catch (Exception ex)
                {
                    // Any failure in the query, the row mapping or the dispatcher calls lands
                    // here. It ends the task with the panel still showing.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "GetLineChartData", ex.Message);
                }

            });

        }

        /// <summary>
        /// Fills the site collection size pie from PieChartData with two slices: this collection
        /// and all other collections.
        /// </summary>
        private void GetPieChartData()
        {
            DashBoardViewModel dashBoardViewModel = null;
            Task.Run(async () =>
            {
                try
                {
                    await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                    {
                                        PieChartPanelForWebApplication.Visibility = System.Windows.Visibility.Visible;
                                        pieChartForWebApplication.Visibility = System.Windows.Visibility.Collapsed;
                                        dashBoardViewModel = this.DataContext as DashBoardViewModel;

                                    }));
                    DBConnectionString dbConnection = new DBConnectionString();
                    string connectionString = dbConnection.GetConnectionString();
                    SqlDataAdapter dataAdapter = new SqlDataAdapter();
                    DataTable fillSet = new DataTable();
                    SqlConnection connection = new SqlConnection(connectionString);

                    connection.Open();

                    // Columns are read by position: 1 URL, 2 size of the other collections, 3 size
                    // of this collection, 4 display name.
                    dataAdapter = new SqlDataAdapter("select * from PieChartData", connection);
                    SqlCommandBuilder commandBuilder = new SqlCommandBuilder(dataAdapter);
                    dataAdapter.InsertCommand = commandBuilder.GetInsertCommand();
                    dataAdapter.Fill(fillSet);
                    var url = string.Empty;
                    if (fillSet.Rows.Count > 0)
                    {
                        // Each row adds its own pair of slices and overwrites the titles. With
                        // several rows, the slices accumulate and the subtitle names the last
                        // row's URL.
                        foreach (DataRow row in fillSet.Rows)
                        {
                            // Math.Round uses banker's rounding by default. For example, 2.5
                            // becomes 2 and 3.5 becomes 4.
                            dashBoardViewModel.PieChartForWebApplication.Add(new PieChartNotification { Name = row[4].ToString(), Size = Math.Round(Convert.ToDouble(row[3])) });
                            dashBoardViewModel.PieChartForWebApplication.Add(new PieChartNotification { Name = "Other Site Collections", Size = Math.Round(Convert.ToDouble(row[2])) });
                            url = row[1].ToString();

                            dashBoardViewModel.ChartTitleForWebApplication = "Site Collection Size";
                            dashBoardViewModel.ChartSubTitleForWebApplication = "Size of " + url;
                        }
                    }
                    connection.Close();
                    // The chart is revealed only if the collection holds items, so an empty table
                    // leaves the loading panel visible. The count also includes items already in
                    // the collection, since nothing in this method clears it.
                    if (dashBoardViewModel.PieChartForWebApplication.Count > 0)
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                        {

                            PieChartPanelForWebApplication.Visibility = System.Windows.Visibility.Collapsed;
                            pieChartForWebApplication.Visibility = System.Windows.Visibility.Visible;
                        }));
                    }

                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "GetPieChartData", ex.Message);
                }
            });

        }

        /// <summary>
        /// Fills the quota pie from PieChartDataForQuota with a used slice and an available slice,
        /// taken from the first row only.
        /// </summary>
        private void GetPieChartForQuotaData()
        {
            // The inner task catches its own failures; this outer catch covers only reading the
            // fields and starting the task.
            try
            {
                DashBoardViewModel dashBoardViewModel = null;
                Task.Run(async () =>
            {
                try
                {
                    await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                      {
                          dashBoardViewModel = this.DataContext as DashBoardViewModel;
                          // The error message text block is hidden at the start of every load.
                          txtErrorMessageForQuota.Visibility = System.Windows.Visibility.Collapsed;
                          PieChartPanelForQuota.Visibility = System.Windows.Visibility.Visible;
                          pieChartForQuota.Visibility = System.Windows.Visibility.Collapsed;
                      }));

                    DBConnectionString dbConnection = new DBConnectionString();
                    string connectionString = dbConnection.GetConnectionString();
                    SqlDataAdapter dataAdapter = new SqlDataAdapter();
                    DataTable fillSet = new DataTable();
                    SqlConnection connection = new SqlConnection(connectionString);

                    connection.Open();

                    // Columns are read by position: 1 whether a quota is set, 2 quota limit, 3
                    // used amount, 4 display name.
                    dataAdapter = new SqlDataAdapter("select * from PieChartDataForQuota", connection);
                    SqlCommandBuilder commandBuilder = new SqlCommandBuilder(dataAdapter);
                    dataAdapter.InsertCommand = commandBuilder.GetInsertCommand();
                    dataAdapter.Fill(fillSet);
                    if (fillSet.Rows.Count > 0)
                    {
                        foreach (DataRow row in fillSet.Rows)
                        {
                            // A bit column turns into "True" through ToString. The limit is parsed
                            // as text into an int, so a fractional limit such as "500.5" throws
                            // FormatException; that ends the task in the catch below with the
                            // panel still visible.
                            if (row[1].ToString() == "True" && Convert.ToInt32(row[2].ToString()) > 0)
                            {
                                // Used is rounded but available is not. For example, limit 500 and
                                // used 120.4 give slices of 120 and 379.6.
                                var availableQuota = Convert.ToDouble(row[2]) - Convert.ToDouble(row[3]);
                                dashBoardViewModel.PieChartForQuota.Add(new PieChartNotification { Name = row[4].ToString(), Size = Math.Round(Convert.ToDouble(row[3])) });
                                dashBoardViewModel.PieChartForQuota.Add(new PieChartNotification { Name = "Available Quota", Size = availableQuota });
                            }
                            else
                            {
                                // Without a quota, or with a zero limit, the pie shows the used
                                // slice at 100 and the available slice at 0, so the pie is drawn
                                // full.
                                dashBoardViewModel.PieChartForQuota.Add(new PieChartNotification { Name = row[4].ToString(), Size = 100});
                                dashBoardViewModel.PieChartForQuota.Add(new PieChartNotification { Name = "Available Quota (No Quota Assigned)", Size = 0 });
                            }
                            // The loop stops after the first row, so any further rows are ignored.
                            break;
                        }
                    }
                    connection.Close();
                    // The titles are set whether or not any row was read, and they are set from
                    // the background thread.
                    dashBoardViewModel.ChartTitleForQuota = "Site Collection Quota";
                    dashBoardViewModel.ChartSubTitleForQuota = "Used Quota in MB";

                    if (dashBoardViewModel.PieChartForQuota.Count > 0)
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                        {

                            PieChartPanelForQuota.Visibility = System.Windows.Visibility.Collapsed;
                            pieChartForQuota.Visibility = System.Windows.Visibility.Visible;
                        }));
                    }


                }
                catch (Exception exception)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "GetPieChartForQuotaData", exception.Message);
                }

            });
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "GetPieChartForQuotaData", ex.Message);
            }
        }

        void Button_Click(object sender, RoutedEventArgs e)
        {


        }
        /// <summary>
        /// Shows web, list, user and group counts from SiteCollectionDetailsForTableData. Because
        /// it is async void, its caller gets control back at the first await.
        /// </summary>
        private async void UpdateSiteCollectionInfo()
        {
            try
            {
                DBConnectionString dbConnection = new DBConnectionString();
                string connectionString = dbConnection.GetConnectionString();
                SqlConnection connection = new SqlConnection(connectionString);
                connection.Open();
                SqlCommand command = new SqlCommand("select * from SiteCollectionDetailsForTableData", connection);
                SqlDataReader reader = command.ExecuteReader();


                // Each row awaits a dispatcher call that reads the columns on the UI thread. The
                // await keeps the reader from moving on or closing until that call has finished.
                // With several rows the last row's counts stay on screen; with no rows the loading
                // indicators stay visible.
                while (reader.Read())
                {

                    await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        webCountTick.Visibility = System.Windows.Visibility.Visible;
                        webCountloading.Visibility = System.Windows.Visibility.Collapsed;
                        webMainGrid.Visibility = System.Windows.Visibility.Visible;
                        // Columns are read by position: 4 webs, 5 lists, 7 users, 8 groups. A NULL
                        // in any of them throws, and the error is logged by the catch below.
                        webCountTextBlock.Text = reader.GetInt32(4).ToString();

                        listCounttick.Visibility = System.Windows.Visibility.Visible;
                        listCountloading.Visibility = System.Windows.Visibility.Collapsed;
                        listMainGrid.Visibility = System.Windows.Visibility.Visible;
                        listCountTextBlock.Text = reader.GetInt32(5).ToString();

                        userCountTick.Visibility = System.Windows.Visibility.Visible;
                        userCountloading.Visibility = System.Windows.Visibility.Collapsed;
                        userMaingrid.Visibility = System.Windows.Visibility.Visible;
                        userCountTextBlock.Text = reader.GetInt32(7).ToString();

                        groupCountTick.Visibility = System.Windows.Visibility.Visible;
                        groupCountloading.Visibility = System.Windows.Visibility.Collapsed;
                        groupMainGrid.Visibility = System.Windows.Visibility.Visible;
                        groupCountTextBlock.Text = reader.GetInt32(8).ToString();

                    }));


                }
                reader.Close();
                connection.Close();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "UpdateSiteCollectionInfo", ex.Message);
            }

        }

        /// <summary>
        /// Each click builds a new UsageReports and navigates to it before setting the combo box.
        /// The selection needs the page's controls in place, so the order matters.
        /// </summary>
        private void PageHitsButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {

                Home home = System.Windows.Application.Current.MainWindow as Home;
                home.mainMenuTab.SelectedIndex = 2;
                home.siteCollectionSummaryTabs.tab_Main.SelectedIndex = 3;
                home.siteCollectionSummaryTabs.usageReports = new UsageReports(home.siteCollectionSummaryTabs,_connectAgent,home.siteCollectionSummaryTabs._mainPath);
                home.siteCollectionSummaryTabs.mainFrame.Navigate(home.siteCollectionSummaryTabs.usageReports);
                // The SelectionChanged call runs only if the selected entry is a ListBoxItem, so
                // other item types or an empty combo box leave the report unrefreshed. This
                // handler always passes false where the other usage handlers pass a refresh flag.
                home.siteCollectionSummaryTabs.usageReports.cmb_DateRange.SelectedIndex = 4;

                var item = home.siteCollectionSummaryTabs.usageReports.cmb_DateRange.SelectedItem as ListBoxItem;
                if (item != null)
                    home.siteCollectionSummaryTabs.usageReports.SelectionChanged(item.Content.ToString(), false, false, NavigationType.DashBoard, null);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "PageHitsButton_Click", ex.Message);

            }
        }

        private void SiteSummaryButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {

                Home home = System.Windows.Application.Current.MainWindow as Home;
                home.mainMenuTab.SelectedIndex = 2;
                home.siteCollectionSummaryTabs.tab_Main.SelectedIndex = 3;
                home.siteCollectionSummaryTabs.usageReports = new UsageReports(home.siteCollectionSummaryTabs, _connectAgent, home.siteCollectionSummaryTabs._mainPath);
                home.siteCollectionSummaryTabs.mainFrame.Navigate(home.siteCollectionSummaryTabs.usageReports);
                home.siteCollectionSummaryTabs.usageReports.cmbSummaryDateCriteria.SelectedIndex = 4;

                var item = home.siteCollectionSummaryTabs.usageReports.cmbSummaryDateCriteria.SelectedItem as ListBoxItem;
                if (item != null)
                    home.siteCollectionSummaryTabs.usageReports.SelectionChanged(item.Content.ToString(), false, false, NavigationType.DashBoard, null);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "SiteSummaryButton_Click", ex.Message);

            }
        }

        /// <summary>
        /// Opens the policy reports tab with the site quota criterion preselected.
        /// </summary>
        private void SiteCollectionQuotas_Click(object sender, RoutedEventArgs e)
        {
            try
            {

                Home home = System.Windows.Application.Current.MainWindow as Home;
                home.mainMenuTab.SelectedIndex = 2;
                home.siteCollectionSummaryTabs.tab_Main.SelectedIndex = 2;
                // The detail-view flag is set before the page is built, so the new page sees
                // false.
                home.siteCollectionSummaryTabs.IsDetailedViewNeeded = false;
                home.siteCollectionSummaryTabs.policyReports = new PolicyReports(home.siteCollectionSummaryTabs, _connectAgent, home.siteCollectionSummaryTabs._mainPath);
                home.siteCollectionSummaryTabs.mainFrame.Navigate(home.siteCollectionSummaryTabs.policyReports);
                home.siteCollectionSummaryTabs.policyReports.cbo_SiteQuotaCriteria.SelectedIndex = 2;
                var item = home.siteCollectionSummaryTabs.policyReports.cbo_SiteQuotaCriteria.SelectedItem as ListBoxItem;
                // The refresh flag is passed to SelectionChanged, copied into the first-load
                // marker and then cleared. For example, with the flag true, this click gets true
                // and later clicks pass false until something sets the flag again.
                if (item != null)
                    home.siteCollectionSummaryTabs.policyReports.SelectionChanged(item.Content.ToString(), false, home.IsDashboardSiteCollectionRefreshNeeded, null);
                home.IsFirstTimeSiteCollectionLoad = home.IsDashboardSiteCollectionRefreshNeeded;
                home.IsDashboardSiteCollectionRefreshNeeded = false;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "SiteSummaryButton_Click", ex.Message);

            }
        }

        /// <summary>
        /// The button click and the chart's preview mouse-down both go through
        /// PageHitsForDashBoard.
        /// </summary>
        private void ColumnChartPageHits_Click(object sender, RoutedEventArgs e)
        {
            PageHitsForDashBoard();
        }

        /// <summary>
        /// Works like PageHitsButton_Click but also turns off the detailed view and applies the
        /// page hits refresh flag once, as the quota handler does.
        /// </summary>
        private void PageHitsForDashBoard()
        {
            try
            {

                Home home = System.Windows.Application.Current.MainWindow as Home;
                home.mainMenuTab.SelectedIndex = 2;
                home.siteCollectionSummaryTabs.tab_Main.SelectedIndex = 3;
                home.siteCollectionSummaryTabs.IsDetailedViewNeeded = false;
                home.siteCollectionSummaryTabs.usageReports = new UsageReports(home.siteCollectionSummaryTabs, _connectAgent, home.siteCollectionSummaryTabs._mainPath);
                home.siteCollectionSummaryTabs.mainFrame.Navigate(home.siteCollectionSummaryTabs.usageReports);
                home.siteCollectionSummaryTabs.usageReports.cmb_DateRange.SelectedIndex = 4;

                var item = home.siteCollectionSummaryTabs.usageReports.cmb_DateRange.SelectedItem as ListBoxItem;
                if (item != null)
                    home.siteCollectionSummaryTabs.usageReports.SelectionChanged(item.Content.ToString(), false, home.IsDashboardPageHitsRefreshNeeded, NavigationType.DashBoard, null);
                home.IsFirstTimePageHitsLoad = home.IsDashboardPageHitsRefreshNeeded;
                home.IsDashboardPageHitsRefreshNeeded = false;

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "SiteSummaryButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Opens the usage summary at criteria index 4 and applies the site summary refresh flag
        /// once.
        /// </summary>
        private void webCountButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {

                Home home = System.Windows.Application.Current.MainWindow as Home;
                home.mainMenuTab.SelectedIndex = 2;
                home.siteCollectionSummaryTabs.tab_Main.SelectedIndex = 3;
                home.siteCollectionSummaryTabs.IsDetailedViewNeeded = false;
                home.siteCollectionSummaryTabs.usageReports = new UsageReports(home.siteCollectionSummaryTabs, _connectAgent, home.siteCollectionSummaryTabs._mainPath);
                home.siteCollectionSummaryTabs.mainFrame.Navigate(home.siteCollectionSummaryTabs.usageReports);
                home.siteCollectionSummaryTabs.usageReports.cmbSummaryDateCriteria.SelectedIndex = 4;

                var item = home.siteCollectionSummaryTabs.usageReports.cmbSummaryDateCriteria.SelectedItem as ListBoxItem;
                if (item != null)
                    home.siteCollectionSummaryTabs.usageReports.SelectionChanged(item.Content.ToString(), false, home.IsDashboardSiteSummaryRefreshNeeded, NavigationType.DashBoard, null);
                home.IsFirstTimeSiteSummaryLoad = home.IsDashboardSiteSummaryRefreshNeeded;
                home.IsDashboardSiteSummaryRefreshNeeded = false;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "SiteSummaryButton_Click", ex.Message);

            }
        }

        /// <summary>
        /// A preview event, so it fires before the chart's own handling of the mouse-down.
        /// </summary>
        private void ColumnChartForPageHits_PreviewMouseDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            PageHitsForDashBoard();
        }

        /// <summary>
        /// Opens the usage summary at criteria index 5 and applies the user visits refresh flag
        /// once.
        /// </summary>
        private void BarChartButtonForTopVisitors_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Home home = System.Windows.Application.Current.MainWindow as Home;
                home.mainMenuTab.SelectedIndex = 2;
                home.siteCollectionSummaryTabs.tab_Main.SelectedIndex = 3;
                home.siteCollectionSummaryTabs.IsDetailedViewNeeded = false;
                home.siteCollectionSummaryTabs.usageReports = new UsageReports(home.siteCollectionSummaryTabs, _connectAgent, home.siteCollectionSummaryTabs._mainPath);
                home.siteCollectionSummaryTabs.mainFrame.Navigate(home.siteCollectionSummaryTabs.usageReports);
                home.siteCollectionSummaryTabs.usageReports.cmbSummaryDateCriteria.SelectedIndex = 5;

                var item = home.siteCollectionSummaryTabs.usageReports.cmbSummaryDateCriteria.SelectedItem as ListBoxItem;
                if (item != null)
                    home.siteCollectionSummaryTabs.usageReports.SelectionChanged(item.Content.ToString(), false, home.IsDashboardUserVisitsRefreshNeeded, NavigationType.DashBoard, null);
                // The first-load marker set here is the site summary one, the same marker
                // webCountButton_Click sets.
                home.IsFirstTimeSiteSummaryLoad = home.IsDashboardUserVisitsRefreshNeeded;
                home.IsDashboardUserVisitsRefreshNeeded = false;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextDashBoard", "SiteSummaryButton_Click", ex.Message);

            }
        }
    }
}
