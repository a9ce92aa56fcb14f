using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Threading.Tasks;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Utilities;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Fields of SelectAgent that its pieces read and write but that no piece declared.
    /// </summary>
    public partial class SelectAgent
    {
        /// <summary>Owner of the dialogs and message boxes this page opens.</summary>
        internal Window ownerWindow;

        private Home home;

        /// <summary>The main window (Home), owner of the SQL settings dialog.</summary>
        private Home homeWindow { get { return Home; } }

        /// <summary>The farm popup last opened from a favourite, read by the Escape handler.</summary>
        private Popup esd;

        private bool ers;

        private Window Et3hJZ;

        private bool _loadAgentRefresh;

        private List<ContextInfo> agentList;

        private List<WebApplicationModel> applicationArrayList;

        /// <summary>View over the favourite web applications shown in the grid (Webappprovider's view).</summary>
        internal CollectionView serverConnectionGridView { get { return Webappprovider.View as CollectionView; } }
    
        /// <summary>The main window (Home) whose view model holds the agent collection.</summary>
        internal Home Home
        {
            get { return _home ?? (_home = Application.Current.MainWindow as Home); }
            set { _home = value; }
        }

        /// <summary>True when the local machine is provisioned silently, as one standalone agent.</summary>
        private bool IsSilentOperation;

        private bool ForSilentSource;

        /// <summary>
        /// Shows a provisioning failure that ExceptionManager handed to the dispatcher, and keeps
        /// the application running.
        /// </summary>
        private void ThrowToMainAppDomain(object sender, System.Windows.Threading.DispatcherUnhandledExceptionEventArgs e)
        {
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "ThrowToMainAppDomain", e.Exception.Message);
            MessageBox.Show(e.Exception.Message, "Provisioning", MessageBoxButton.OK, MessageBoxImage.Error);
            e.Handled = true;
        }

        /// <summary>The welcome page that hosts this agent list.</summary>
        internal Pages.WelcomePage ParentPage { get { return _welcomepage; } }

        /// <summary>The list of registered agents (agentsList), under the names the other pages use.</summary>
        internal ListBox AgentDataGrid { get { return agentsList; } }

        internal ListBox AgentListBox { get { return agentsList; } }

        internal ListBox agentListBox { get { return agentsList; } }

        internal ListBox AgentList { get { return agentsList; } }

        internal ListBox agentManager { get { return agentsList; } }

        internal ListBox lstAgents { get { return agentsList; } }

        /// <summary>The agent chosen in the agent list.</summary>
        internal AgentViewModel connectedAgent { get { return agentsList.SelectedItem as AgentViewModel; } }

        /// <summary>The agents the agent list shows (the shell's AgentCollection).</summary>
        internal ObservableCollection<AgentViewModel> agentViewCollection { get { return home.HomeViewModel.AgentCollection; } }

        /// <summary>The favourite site contexts (cInfo).</summary>
        internal List<ContextInfo> contexts { get { return cInfo; } }

        /// <summary>The agent chosen in the agent list, as the connect page reads it.</summary>
        internal ListBox cbAgent { get { return agentsList; } }

        /// <summary>The list of the favourite site collections (favouriteSiteCollectionList), whose items are ContextInfo.</summary>
        internal ListBox dataCollection { get { return favouriteSiteCollectionList; } }

        /// <summary>The SQL servers the page lists (_sqlserverSettings), as the settings view names them.</summary>
        internal ObservableCollection<SQLSettingsViewModel> SqlSettingsCollection
        {
            get { return _sqlserverSettings; }
            set { _sqlserverSettings = value; }
        }

        internal ListBox sqlSettingsGrid { get { return lst_server; } }

        /// <summary>The expander of the SQL servers (esm).</summary>
        internal Expander sqlServerExpander { get { return esm; } }

        internal Expander sqlServersExpander { get { return esm; } }

        internal Expander sqlServerDetailsExpander { get { return esm; } }

        /// <summary>The expander of the favourites (favouritesExpander) and its site collections panel (wSNjXZ).</summary>
        internal Expander Favourites { get { return favouritesExpander; } }

        internal StackPanel favouritesStackPanel { get { return wSNjXZ; } }

        /// <summary>The favourite site contexts (cInfo) with their credentials.</summary>
        internal List<ContextInfo> FavouriteItems { get { return cInfo; } }

        internal List<ContextInfo> CredentialsCollections { get { return cInfo; } }

        /// <summary>The list of the favourite site collections (favouriteSiteCollectionList), whose items are ContextInfo.</summary>
        internal ListBox cmbSiteCollectionUrl { get { return favouriteSiteCollectionList; } }

        /// <summary>The SQL server chosen on the page; cleared when the app database is removed.</summary>
        internal SQLSettingsViewModel sqlContext;

        /// <summary>True while the app database is being removed, so the tiles show no counts.</summary>
        private bool RemovingAppDatabase;

        /// <summary>The hide column beside the agent list shows while HideSettings holds an entry.</summary>
        private static class enableVshield
        {
            internal static List<string> HideSettings;
        }

        /// <summary>The home tiles: this page reaches Home's side menu as dockItTileView.</summary>
        internal SelectAgent dashboardView { get { return this; } }

        internal MetroMenu dockItTileView { get { return Home != null ? Home.Menu : null; } }

        /// <summary>Builds the home tiles (Home's side menu) again.</summary>
        private void BuildReportTile()
        {
            if (Home != null)
            {
                Home.Menu = new MetroMenu("Home");
            }
        }

        /// <summary>
        /// Fills the counts of the home tiles; while the app database is removed the notification
        /// tile counts nothing.
        /// </summary>
        private void PopulateReportTiles()
        {
            if (RemovingAppDatabase && dockItTileView != null && dockItTileView.Menu != null && dockItTileView.Menu.Count > 2)
            {
                dockItTileView.Menu[2].TaskCount = 0;
            }
        }

        /// <summary>
        /// Shows the no-favourites panel when the site context has no favourite site collection
        /// or web application left.
        /// </summary>
        private void SiteContextTasks()
        {
            bool hasFavourites = (siteCollections != null && siteCollections.Count > 0) || (favourites != null && favourites.Count > 0);
            noserver.Visibility = hasFavourites ? Visibility.Collapsed : Visibility.Visible;
        }

        /// <summary>The favourite site collections (cInfo), as the favourites handlers name them.</summary>
        internal List<ContextInfo> siteCollections { get { return cInfo; } }

        /// <summary>The favourite web applications (_webApplicationModel), as the favourites handlers name them.</summary>
        internal List<WebApplicationModel> favourites { get { return _webApplicationModel; } }

        internal List<WebApplicationModel> allWebApplications { get { return _webApplicationModel; } }

        /// <summary>The list of the favourite site collections.</summary>
        internal ListBox siteCollectionList { get { return favouriteSiteCollectionList; } }

        internal ListBox siteCollectionGridList { get { return favouriteSiteCollectionList; } }

        internal ListBox ListOfSitecollections { get { return favouriteSiteCollectionList; } }

        /// <summary>The list of the favourite web applications.</summary>
        internal ListBox favoritesGrid { get { return etd; } }

        internal ListBox favoriteList { get { return etd; } }

        internal ListBox ListOfWebApplications { get { return etd; } }

        /// <summary>
        /// Loads the favourite site collections (Load) and shows them.
        /// </summary>
        public Task SiteCollectionLoad()
        {
            return Load();
        }

        /// <summary>
        /// Reloads the registered agents from the ProvisionAgents table and probes each one again,
        /// so the list shows the status the agent reported; a re-provisioning message on the
        /// welcome page gives way to the agent details again.
        /// </summary>
        private async Task RefreshRegisteredAgentStatus(string agentName)
        {
            await LoadAgentDetails();
            await LoadConnectedAgents(false, false);
            if (_welcomepage != null)
            {
                await Dispatcher.BeginInvoke(new Action(() =>
                {
                    _welcomepage.agentStatusControl.reprovisioningPanel.Visibility = Visibility.Collapsed;
                    _welcomepage.agentStatusControl.agentDetailsPanel.Visibility = Visibility.Visible;
                }));
            }
        }

        /// <summary>
        /// Shows the agents in the agent grid and list, with their count.
        /// </summary>
        private void RefreshAgentList(ObservableCollection<AgentViewModel> agents)
        {
            Dispatcher.BeginInvoke(new Action(() =>
            {
                AgentDataGrid.ItemsSource = agents;
                agentsList.ItemsSource = agents;
                AgentsCount.Text = "AGENTS (" + agents.Count + ")";
                grd_noAgents.Visibility = agents.Count > 0 ? Visibility.Collapsed : Visibility.Visible;
            }));
        }

        /// <summary>
        /// Sends the provisioning request to the agent selected in the agent grid through the task
        /// runner's ProvisionManager; the agent answers through the callback, which stores the farm.
        /// </summary>
        private void ProvisionAgent()
        {
            AgentViewModel agent = AgentDataGrid.SelectedItem as AgentViewModel;
            if (agent != null)
            {
                // The farm type the agent was registered with (Production, UAT ...) is kept by name.
                SPFarmType farmType;
                if (!Enum.TryParse(agent.FarmType, out farmType))
                {
                    farmType = GetFarmType(agent.FarmType);
                }
                new ProvisionManager().ProvisionMessage(agent.AgentName, agent.Port, farmType);
            }
        }

        /// <summary>
        /// Opens the application database the agents write to and tells whether it answered.
        /// </summary>
        private void TestDatabaseConnection(AgentViewModel agent)
        {
            try
            {
                using (SqlConnection connection = new SqlConnection(new DBConnectionString().GetConnectionString()))
                {
                    connection.Open();
                }
                MessageBox.Show("The database used by '" + agent.AgentName + "' is reachable.", "Test database", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "TestDatabaseConnection", ex.Message);
                MessageBox.Show(ex.Message, "Test database", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Shows the favourite web applications loaded into applicationArrayList.
        /// </summary>
        private void BindFavoriteWebApplications()
        {
            _webApplicationModel = applicationArrayList;
            ViewFavouriteWebApplications();
        }

        /// <summary>
        /// Shows the favourite site collections loaded into agentList.
        /// </summary>
        private void BindAgents()
        {
            cInfo = agentList;
            ViewFavouriteSites();
        }
    }
}
