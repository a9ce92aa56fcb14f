/*
 * Sets up the agent-selection page when it loads. It hooks the task runner's agent and IIS events
 * and binds the page to the main window's view model. Only once configuration is complete does it
 * load favourite site collections and web applications, showing or collapsing their panels by
 * count, and then load agents. The IIS settings event reloads agents through the same
 * LoadAgentDetails and LoadConnectedAgents pair. Dashboard refresh runs on the dispatcher: it puts
 * the dashboard's count tiles and charts into a loading state, looks up the newest "Dashboard" job
 * for the current web and sends a one-day chart request with that job id.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Threading;
using System.Windows.Media.Animation;
using System.Threading.Tasks;
using System.Runtime.Serialization.Json;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using Microsoft.AspNet.SignalR.Hubs;
using Pelvera.SPInsight.Common;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.ProcessManagement;
using System.ComponentModel;
using System.Windows.Media.Effects;
using Pelvera.SharePoint.Remoting;
using Pelvera.SPInsight.Pages;
using System.DirectoryServices;
using System.DirectoryServices.ActiveDirectory;
using System.Security.Principal;
using Pelvera.SPInsight.Core.Communication;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for SelectAgent.xaml
    /// </summary>
    public partial class SelectAgent : Page
    {
        #region Declarations

        /// <summary>
        /// Registered under the name "FavouriteRecordPerPage" with a default of 6; every change is
        /// routed through OnRecordPerPageChanged.
        /// </summary>
        public static readonly DependencyProperty RecordPerPageProperty =
          DependencyProperty.Register("FavouriteRecordPerPage", typeof(int),
          typeof(SelectAgent), new PropertyMetadata(6, new PropertyChangedCallback(OnRecordPerPageChanged)));

        /// <summary>
        /// Registered as "FavouriteWebRecordPerPage" with a default of 5; changes go through
        /// OnWebRecordPerPageChanged.
        /// </summary>
        public static readonly DependencyProperty WebRecordPerPageProperty =
         DependencyProperty.Register("FavouriteWebRecordPerPage", typeof(int),
         typeof(SelectAgent), new PropertyMetadata(5, new PropertyChangedCallback(OnWebRecordPerPageChanged)));

        #endregion

        #region Methods and Functions

        /// <summary>
        /// Because this is async void, the surrounding try/catch is the only place its awaited
        /// failures are caught and logged. The handler detaches itself only at the end of the try
        /// block, so a thrown exception leaves it attached for the next Loaded event.
        /// </summary>
        async void SelectAgent_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // A new TaskRunnerCore is created on every run, and both event handlers are
                // attached to that instance's event source.
                _taskRunner = new TaskRunnerCore();
                _eventSource = _taskRunner.TaskRunnerEventSource;
                _eventSource.AgentLoad += new AgentLoadEventHandler(_eventSource_AgentLoad);
                _eventSource.IISSettingsLoad += new IISSettingsEventHandler(_eventSource_IISSettingsLoad);

                // If the main window is not a Home, home is null and the next line throws into the
                // catch below.
                home = Application.Current.MainWindow as Home;
                this.DataContext = home.HomeViewModel;
                Load();

                // An unconfigured setup skips all favourites and agent loading.
                if (home._isConfigurationCompleted)
                {
                    await SiteCollectionLoad();

                    // A null cInfo leaves the expanders as the XAML set them; an empty list opens
                    // esm and hides the favourites panel instead.
                    if (cInfo != null)
                    {
                        // A non-empty list collapses esm and the agent list and opens the
                        // favourites expander, so saved sites are what the user sees first.
                        if (cInfo.Count > 0)
                        {
                            esm.IsExpanded = false;
                            agentListStackPanel.IsExpanded = false;
                            favouritesExpander.IsExpanded = true;
                            wSNjXZ.Visibility = Visibility.Visible;
                        }
                        else
                        {
                            esm.IsExpanded = true;
                            wSNjXZ.Visibility = Visibility.Collapsed;
                        }
                    }

                    // Web application favourites are loaded only after the site collections have
                    // finished loading.
                    await FavoriteWebApplicationLoad();

                    // Same pattern as the sites: null leaves the panel untouched, and a count of 0
                    // collapses it.
                    if (_webApplicationModel != null)
                    {
                        if (_webApplicationModel.Count > 0)
                        {
                            webApplicationFavouritesPanel.Visibility = Visibility.Visible;
                        }
                        else
                        {
                            webApplicationFavouritesPanel.Visibility = Visibility.Collapsed;
                        }
                    }

                }
                else
                {
                    // Without configuration, both favourites panels start hidden.
                    this.wSNjXZ.Visibility = System.Windows.Visibility.Collapsed;
                    this.webApplicationFavouritesPanel.Visibility = System.Windows.Visibility.Collapsed;
                }
                
                // Runs in both branches, configured or not.
                LoadSqlServerDetails(true);
        
                if (home._isConfigurationCompleted)
                {
                    // Agent details are awaited so LoadConnectedAgents sees them; it receives the
                    // current _loadAgentRefresh flag.
                    await LoadAgentDetails();
                    LoadConnectedAgents(_loadAgentRefresh, false);
                }
                // Unsubscribing stops a later Loaded event, for example after navigating back to
                // the page, from repeating this setup.
                this.Loaded -= SelectAgent_Loaded; 
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, not the stack trace.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "SelectAgent_Loaded", ex.Message);
            }
        }


        /// <summary>
        /// After an IIS settings change the favourite sites panel is reset and agents are reloaded
        /// with both flags false. Nothing happens until settingsDailogue and its iisSettings exist.
        /// </summary>
        async void _eventSource_IISSettingsLoad(object sender, IISSettingsEventArgs e)
        {
            try
            {
                // Both checks must pass; otherwise the event is ignored.
                if (settingsDailogue != null)
                    if (settingsDailogue.iisSettings != null)
                    {
                        settingsDailogue.iisSettings.showNoFavouriteSitesPanel();

                        await LoadAgentDetails();

                        // Unlike the load path, both flags are passed as false here.
                        LoadConnectedAgents(false, false);
                    }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "_eventSource_IISSettingsLoad", ex.Message);
            }
        }

        /// <summary>
        /// BeginInvoke returns a DispatcherOperation, so the await completes once
        /// RefreshDashboardCharts has run on the UI thread.
        /// </summary>
        async Task RefreshDashboardAsync()
        {
            await Dispatcher.BeginInvoke(new Action(RefreshDashboardCharts));
        }

        /// <summary>
        /// Static, so it gets the Home window itself; a null contextPage makes the whole refresh a
        /// no-op.
        /// </summary>
        static void RefreshDashboardCharts()
        {
            Home home = Application.Current.MainWindow as Home;

            if (home.contextPage != null)
            {
                // Each of the four tiles (web, list, user, group) gets the same reset: tick
                // hidden, loading element shown, main grid hidden and count text cleared.
                home.contextPage.cDashborad.webCountTick.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.webCountloading.Visibility = Visibility.Visible;
                home.contextPage.cDashborad.webMainGrid.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.webCountTextBlock.Text = "";

                home.contextPage.cDashborad.listCounttick.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.listCountloading.Visibility = Visibility.Visible;
                home.contextPage.cDashborad.listMainGrid.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.listCountTextBlock.Text = "";

                home.contextPage.cDashborad.userCountTick.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.userCountloading.Visibility = Visibility.Visible;
                home.contextPage.cDashborad.userMaingrid.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.userCountTextBlock.Text = "";

                home.contextPage.cDashborad.groupCountTick.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.groupCountloading.Visibility = Visibility.Visible;
                home.contextPage.cDashborad.groupMainGrid.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.groupCountTextBlock.Text = "";

                // Each chart panel is shown while its chart stays hidden until new data arrives.
                home.contextPage.cDashborad.ColumnChartPanelForPageHits.Visibility = Visibility.Visible;
                home.contextPage.cDashborad.ColumnChartForPageHits.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.PieChartPanelForWebApplication.Visibility = Visibility.Visible;
                home.contextPage.cDashborad.pieChartForWebApplication.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.PieChartPanelForQuota.Visibility = Visibility.Visible;
                home.contextPage.cDashborad.pieChartForQuota.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.txtErrorMessageForQuota.Visibility = Visibility.Collapsed;
                home.contextPage.cDashborad.BarChartPanelForTopVisits.Visibility = Visibility.Visible;
                home.contextPage.cDashborad.barChartForTopVisits.Visibility = Visibility.Collapsed;

                // Stays 0 when no matching job exists, because FirstOrDefault returns the default
                // value.
                int jobId = 0;

                DBConnectionString dbConnection = new DBConnectionString();
                string connectionString = dbConnection.GetConnectionString();

                using (SharePointContext context = new SharePointContext(connectionString))
                {
                    // Ordering by uniqueId descending picks the most recent Dashboard job for this
                    // exact web URL.
                    jobId = context.Jobs
                        .Where(m => m.JobName == "Dashboard" && m.URL == home.contextPage.mainpage.web.Url)
                        .OrderByDescending(m => m.uniqueId)
                        .Select(m => m.uniqueId)
                        .FirstOrDefault();
                }

                // The constructor values are partly replaced below; for example, Name becomes
                // "Chart" instead of "Charts".
                ReportProperties reportProperties = new ReportProperties("Charts", home.contextPage.mainpage.web.Url, Convert.ToInt64(home.contextPage.mainpage.userID), "");
                CommonFunctions commonFunctions = new CommonFunctions();

                reportProperties.Name = "Chart";
                reportProperties.Url = home.contextPage.mainpage.web.Url;
                reportProperties.Scope = 0;
                reportProperties.DateRange = "Last N Days";
                reportProperties.Days = 1;
                // With Days = 1, the window runs from one day before now up to now; if it is now
                // 10:00, the window starts at 10:00 the day before.
                reportProperties.StartDate = DateTime.Now.AddDays(-1);
                reportProperties.EndDate = DateTime.Now;
                reportProperties.UserId = Convert.ToInt64(home.contextPage.mainpage.userID);
                reportProperties.Category = "WebInstance";

                // The request is sent even when jobId is 0.
                commonFunctions.SendMessage(reportProperties, jobId);
            }
        }

        /// <summary>
        /// Swaps the welcome page from the agent details view to the reprovisioning view.
        /// </summary>
        void showReprovisionPanel()
        {
            _welcomepage.agentDetailsPanel.Visibility = Visibility.Collapsed;
            _welcomepage.reprovisioningPanel.Visibility = Visibility.Visible;
        }

        void ShowViewMoreButton()
        {
            FDwxxZ.Visibility = Visibility.Visible;
        }

        void ViewFavouriteWebApplications()
        {
            // The count label and the hiding of webApplicationCountGrid follow _webApplicationModel.Count, so an empty list shows 0 and
            // hides webApplicationCountGrid.
            WebTotalRecords = _webApplicationModel.Count;

            // This only collapses the count grid; nothing here makes it visible again when the
            // count is non-zero.
            if (WebTotalRecords == 0)
            {
                webApplicationCountGrid.Visibility = Visibility.Collapsed;
            }

            lblWebApplicationCount.Content = WebTotalRecords;
            // Clearing Source first makes the view rebuild even when the same list instance is
            // assigned again.
            Webappprovider.Source = null;
            Webappprovider.Source = _webApplicationModel;

            // The pager is set up after the source is bound, so it works from the fresh view.
            LoadFavouriteFarmPager();

            // Each call adds another handler to the Filter event, so calling this method
            // repeatedly adds WebView_Filter again each time.
            Webappprovider.Filter += new FilterEventHandler(WebView_Filter);

            // etd binds to the view source, so its items follow the filter and pager.
            etd.DataContext = Webappprovider;

            // The previous-page button appears only after the first page (index 0).
            if (WebPageIndex > 0)
            {
                btnPreviousWebApplicationPage.Visibility = Visibility.Visible;
            }
            else
            {
                btnPreviousWebApplicationPage.Visibility = Visibility.Collapsed;
            }
        }

        void ViewFavouriteSites()
        {
            // Unlike the web application view, a null cInfo here throws.
            TotalRecords = cInfo.Count;

            if (TotalRecords == 0)
            {
                siteCollectionCountGrid.Visibility = Visibility.Collapsed;
            }

            lblSiteCollectionCount.Content = TotalRecords;
            agrListView.Source = null;
            agrListView.Source = cInfo;

            // Recomputes the per-page values after the source changes, before the filter is
            // attached.
            UpdateRecordPageProperty();

            // As with the web applications view, each call adds another View_Filter handler to the Filter
            // event.
            agrListView.Filter += new FilterEventHandler(View_Filter);

            // favouriteSiteCollectionList binds to the filtered view, not to cInfo directly.
            favouriteSiteCollectionList.DataContext = agrListView;

            if (PageIndex > 0)
            {
                btn_PreviousPage.Visibility = Visibility.Visible;
            }
            else
            {
                btn_PreviousPage.Visibility = Visibility.Collapsed;
            }

            // The panel visibility follows cInfo.Count directly, so emptying the favourite sites
            // hides the whole panel.
            if (cInfo.Count > 0)
            {
                wSNjXZ.Visibility = Visibility.Visible;
            }
            else
            {
                wSNjXZ.Visibility = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Same expander and panel states that the load path applies for a non-empty site list.
        /// </summary>
        void ShowFavouriteSitesPanel()
        {
            esm.IsExpanded = false;
            favouritesExpander.IsExpanded = true;
            wSNjXZ.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Mirrors the empty-list case of the load path.
        /// </summary>
        void HideFavouriteSitesPanel()
        {
            esm.IsExpanded = true;
            wSNjXZ.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// This and ShowWebApplicationPanel set the same panel to Visible.
        /// </summary>
        void ShowFavouriteWebApplications()
        {
            webApplicationFavouritesPanel.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Has the same effect as HideWebApplicationPanel.
        /// </summary>
        void HideFavouriteWebApplications()
        {
            webApplicationFavouritesPanel.Visibility = Visibility.Collapsed;
        }

        void ShowWebApplicationPanel()
        {
            webApplicationFavouritesPanel.Visibility = Visibility.Visible;
        }

        void HideWebApplicationPanel()
        {
            webApplicationFavouritesPanel.Visibility = Visibility.Collapsed;
        }

        #endregion
    }
}
