/*
 * Shows the web applications stored for a chosen SharePoint farm agent, lets the user filter them
 * by title and switch between tile and detailed layouts, and navigates from a chosen item to
 * site-collection selection or sends a reprovision request. The three parameterized constructors
 * hook the agent list's SelectionChanged, so picking another agent reloads the list; the
 * welcome-page and Connect constructors also load once on the first Loaded event.
 * CallWebApplications reads the database on a background task and marshals each clear and add onto
 * the UI thread. The loadVersion counter ensures only the newest load touches the bound
 * collection. Navigation to site collections happens only when a welcome page hosts this page.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Navigation;
using System.ComponentModel.Design;
using Pelvera.SPInsight.Utilities;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Pages;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.ViewModel;
using Pelvera.SPInsight.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core;
namespace Pelvera.SPInsight.UserControls
{
    public partial class SelectWebApplication : Page
    {
        #region private members
        /// <summary>
        /// Agent-selection control whose AgentListBox triggers reloads and supplies the agent for
        /// reprovisioning, view toggles and back navigation.
        /// </summary>
        internal SelectAgent agentSettings;
        /// <summary>
        /// Set only by the Connect constructor; when present, double-click moves the Connect host's
        /// page selector instead of navigating.
        /// </summary>
        private Connect connect;
        /// <summary>
        /// Host whose ExtensionFrame receives site-collection navigation; while null, every
        /// navigation request is ignored.
        /// </summary>
        internal WelcomePage welcomePage;
        /// <summary>The welcome page (welcomePage), as the AD settings dialog names it.</summary>
        internal WelcomePage resultSpinship { get { return welcomePage; } }
        internal IISSettings iisSettings;
        internal DirectorySettings directorySettings;
        internal List<WebApplicationModel> webApplicationList;
        /// <summary>
        /// Agent whose web applications the first Loaded event shows; tbChangeView_Click falls back
        /// to the list's current selection when this is null.
        /// </summary>
        internal AgentViewModel SelectedAgentModel;
        internal CollectionViewSource webApplicationViewSource = new CollectionViewSource();
        internal System.Windows.Controls.Primitives.Popup myPopup = new System.Windows.Controls.Primitives.Popup();
        /// <summary>
        /// Incremented by every CallWebApplications call; a load applies UI changes only while its
        /// captured number still equals this. Example: load 1 captures 1, the user picks another
        /// agent and load 2 captures 2, so load 1's remaining adds see 1 != 2 and are dropped.
        /// </summary>
        private int loadVersion;
        #endregion
        #region Constructor
        public SelectWebApplication()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Subscribes to agent changes but registers no Loaded handler, so nothing loads until the
        /// agent selection changes or the view is toggled.
        /// </summary>
        public SelectWebApplication(SelectAgent agentSettings, AgentViewModel selectedAgentModel)
        {
            InitializeComponent();
            this.agentSettings = agentSettings;
            SelectedAgentModel = selectedAgentModel;
            this.agentSettings.AgentListBox.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(AgentListBox_SelectionChanged);
        }
        /// <summary>
        /// Takes agentSettings from the welcome page, so handlers that later read agentSettings use
        /// the same agent list this constructor subscribed to.
        /// </summary>
        public SelectWebApplication(WelcomePage welcomePage, AgentViewModel selectedAgentModel)
        {
            InitializeComponent();
            this.welcomePage = welcomePage;
            SelectedAgentModel = selectedAgentModel;
            this.agentSettings = welcomePage.agentSettings;
            this.welcomePage.agentSettings.AgentListBox.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(AgentListBox_SelectionChanged);
            SelectWebApplicationUCView.Loaded += new RoutedEventHandler(SelectWebApplicationUCView_Loaded);
        }
        /// <summary>
        /// welcomePage and SelectedAgentModel stay null here, so the first Loaded load only clears
        /// the collection and navigation methods do nothing.
        /// </summary>
        public SelectWebApplication(Connect connect)
        {
            InitializeComponent();
            this.connect = connect;
            this.agentSettings = connect.agentSettings;
            this.connect.agentSettings.AgentListBox.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(AgentListBox_SelectionChanged);
            SelectWebApplicationUCView.Loaded += new RoutedEventHandler(SelectWebApplicationUCView_Loaded);
        }

        /// <summary>
        /// Steps run in this order: start the load, size the grid columns, select the first row,
        /// focus the list. The load is asynchronous, so selecting index 0 may happen before any
        /// item has arrived.
        /// </summary>
        void SelectWebApplicationUCView_Loaded(object sender, RoutedEventArgs e)
        {
            CallWebApplications(SelectedAgentModel);
            SetlstSPContentViewColumnWidth();
            WebAppListBox.SelectedIndex = 0;
            WebAppListBox.Focus();
            // Removing a new delegate instance works because delegate equality compares target and
            // method; the initial load therefore runs only on the first Loaded event, not when the
            // page is shown again after back navigation.
            SelectWebApplicationUCView.Loaded -= new RoutedEventHandler(SelectWebApplicationUCView_Loaded);
        }


        private void WebAppListBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (connect != null)
                {
                    // With a Connect host the clicked item is not used; only the host's Pages
                    // selector moves to index 2.
                    connect.Pages.SelectedIndex = 2;
                }
                else
                {
                    WebApplicationModel model = WebAppListBox.SelectedItem as WebApplicationModel;

                    NavigateSelectSiteCollectionPage(model);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectWebApplication", "WebAppListBox_MouseDoubleClick", ex.Message);
            }

        }


        /// <summary>
        /// Builds a fresh SelectSiteCollection for the given model, stores it on the welcome page
        /// and navigates its frame there. A null model is passed through unchanged.
        /// </summary>
        private void NavigateSelectSiteCollectionPage(WebApplicationModel Agent)
        {
            if (welcomePage != null)
            {
                welcomePage.selectSiteCollection = new SelectSiteCollection(welcomePage, Agent);
                welcomePage.ExtensionFrame.Navigate(welcomePage.selectSiteCollection);
            }
        }
        
        private void AgentListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Clearing ReprovisionAgent makes the next reprovision click pick up the newly
            // selected agent instead of one remembered earlier; this casts the main window to
            // Home.
            Home home = System.Windows.Application.Current.MainWindow as Home;
            home.ReprovisionAgent = null;
            AgentViewModel agent = agentSettings.AgentListBox.SelectedItem as AgentViewModel;
            CallWebApplications(agent);
        }
        /// <summary>
        /// The parameter shadows the field of the same name, so the argument, not the stored agent,
        /// decides which farm is loaded.
        /// </summary>
        internal void CallWebApplications(AgentViewModel SelectedAgentModel)
        {
            WebApplicationViewModel webApplicationViewModel = null;
            // Captured here on the UI thread before the task starts, so every later check compares
            // against the number this call owns.
            int version = ++loadVersion;
            var task = Task.Run(async () =>
            {
                 // DataContext must be read on the UI thread; awaiting the dispatcher operation
                 // holds the background task until the view model has been fetched.
                 await Dispatcher.BeginInvoke(new System.Action(() =>
                     {
                         webApplicationViewModel = DataContext as WebApplicationViewModel;
                     }));
                try
                {
                    // Without a WebApplicationViewModel as DataContext the call does nothing, not
                    // even clearing.
                    if (webApplicationViewModel != null)
                    {
                        // Invoke is synchronous, so the collection is cleared before any query
                        // result is added; the fid lock guards the same collection the adds below
                        // use.
                        Dispatcher.Invoke(new System.Action(() =>
                        {
                            if (version == loadVersion)
                            {
                                lock (webApplicationViewModel.fid)
                                {
                                    webApplicationViewModel.WebApplicationModel.Clear();
                                }
                            }
                        }));

                        // A null agent leaves the collection empty after the clear above.
                        if (SelectedAgentModel != null)
                        {
                            // The agent's Tag is used as the farm id that filters the provisioned
                            // web applications.
                            int farmId = SelectedAgentModel.Tag;
                            DBConnectionString dbConn = new DBConnectionString();
                            string ConnString = dbConn.GetConnectionString();

                            using (SharePointContext context = new SharePointContext(ConnString))
                            {
                                var query = from p in context.ProvisionWebApplications
                                            where p.Farm.Id == farmId
                                            select p;
                                // The query runs and is enumerated on the background thread; each
                                // row is copied into a new WebApplicationModel before it crosses
                                // to the UI thread.
                                foreach (ProvisionWebApplication wa in query)
                                {
                                    // Each row has its own try, so a row that fails to convert is
                                    // logged and skipped while the remaining rows still load.
                                    try
                                    {
                                        WebApplicationModel webApplicationModel = new WebApplicationModel();
                                        webApplicationModel.Title = wa.Title;
                                        webApplicationModel.MaximumUploadFileSize = wa.MaximumUploadFileSize;
                                        webApplicationModel.Quota = wa.Quota;
                                        webApplicationModel.TotalContentDBCount = wa.TotalContentDBCount;
                                        webApplicationModel.TotalSiteCollectionCount = wa.TotalSiteCollectionCount;
                                        // Items take the agent's colour, so every web application
                                        // shown carries the colour of the agent it was loaded for.
                                        webApplicationModel.Color = SelectedAgentModel.Color;
                                        webApplicationModel.WebApplicationId = wa.Id;
                                        webApplicationModel.WebApplicationUniqueId = wa.UniqueId;
                                        // Invoke blocks this task until the item is added, so
                                        // items appear one by one in query order and stop
                                        // appearing once a newer load has started.
                                        Dispatcher.Invoke(new System.Action(() =>
                                        {
                                            if (version == loadVersion)
                                            {
                                                lock (webApplicationViewModel.fid)
                                                {
                                                    webApplicationViewModel.WebApplicationModel.Add(webApplicationModel);
                                                }
                                            }
                                        }));
                                    }
                                    catch (Exception ex)
                                    {
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectWebApplication", "LoadSiteDetails()", ex.Message, ex.InnerException != null ? ex.InnerException.Message : null);
                                    }
                                }
                            }
                        }
                    }

                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectwebApplications", "LoadSiteDetails()", ex.Message);
                }
            });
        }

        /// <summary>
        /// Matches Type against the enum member names with an exact, case-sensitive comparison.
        /// Example: "SPSearchFarm" gives SPSearchFarm, while "spsearchfarm", null or any other text
        /// gives Standalone.
        /// </summary>
        public SPFarmType GetFarmType(string Type)
        {
            SPFarmType farmType;
            if (SPFarmType.SPAppFarm.ToString().Equals(Type))
            {
                farmType = SPFarmType.SPAppFarm;
            }
            else if (SPFarmType.SPFrontEndFarm.ToString().Equals(Type))
            {
                farmType = SPFarmType.SPFrontEndFarm;
            }
            else if (SPFarmType.SPSearchFarm.ToString().Equals(Type))
            {
                farmType = SPFarmType.SPSearchFarm;
            }
            else if (SPFarmType.SPUserProfileFarm.ToString().Equals(Type))
            {
                farmType = SPFarmType.SPUserProfileFarm;
            }
            else
            {
                farmType = SPFarmType.Standalone;
            }
            return farmType;
        }

        private void ReProvisionAgent_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ProvisionManager provisionManager = new ProvisionManager();
                AgentViewModel model = agentSettings.AgentListBox.SelectedItem as AgentViewModel;
                Home mainpage = System.Windows.Application.Current.MainWindow as Home;
                // ReprovisionAgent is filled only when empty, so repeated clicks keep using the
                // first remembered agent until an agent selection change clears it.
                if (mainpage.ReprovisionAgent == null)
                {
                    mainpage.ReprovisionAgent = model;
                }
                // Only the list's current selection is checked here, but the name, port and farm
                // type sent come from the remembered ReprovisionAgent.
                if (model != null)
                {
                    string agentName = mainpage.ReprovisionAgent.AgentName;
                    string port = mainpage.ReprovisionAgent.Port;
                    SPFarmType type = GetFarmType(mainpage.ReprovisionAgent.FarmType);
                    provisionManager.ReProvisionMessage(agentName, port, type);
                    // After the request is sent, the list is hidden and the provisioning status
                    // element shown in its place.
                    _CurrentProvisioningStatus.Visibility = Visibility.Visible;
                    WebAppListBox.Visibility = Visibility.Collapsed;
                }
                else
                {
                    MessageBox.Show("please select an agent to reprovision");
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectwebapplication", "ReProvisionAgent_Click", ex.Message);
            }
        }

        /// <summary>
        /// The Go button lives inside a ListBoxItem template, so the item's model is reached
        /// through the button's TemplatedParent; failed lookups are logged.
        /// </summary>
        private void naviagteGoButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Button button = sender as Button;
                ListBoxItem LBI = button.TemplatedParent as ListBoxItem;
                WebApplicationModel model = LBI.Content as WebApplicationModel;

                NavigateSelectSiteCollectionPage(model);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectWebApplication", "naviagteGoButton_Click", ex.Message);
            }
        }

        private void WebAppListBox_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Only Enter navigates, using the list's current selection.
                if (e.Key == Key.Enter)
                {
                    WebApplicationModel model = WebAppListBox.SelectedItem as WebApplicationModel;

                    NavigateSelectSiteCollectionPage(model);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectWebApplication", "WebAppListBox_KeyDown", ex.Message);
            }
        }
        /// <summary>
        /// Keeps an item when the search text appears anywhere in its title, ignoring case; empty
        /// search text matches every title because IndexOf of an empty string returns 0.
        /// </summary>
        private void CollectionViewSource_Filter(object sender, FilterEventArgs e)
        {
            try
            {
                e.Accepted = ((e.Item as WebApplicationModel).Title.IndexOf(searchTextBox.Text, StringComparison.OrdinalIgnoreCase) >= 0);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectwebapplication", "CollectionViewSource_Filter()", ex.Message);
            }

        }
        private void TheField_TextChanged(object sender, TextChangedEventArgs e)
        {
            CollectionViewSourceRefresh();
        }


       

       
        /// <summary>
        /// Re-runs CollectionViewSource_Filter on every item; returns quietly when the resource or
        /// its view is missing.
        /// </summary>
        public void CollectionViewSourceRefresh()
        {
            CollectionViewSource cvs = FindResource("WebApplicationViewSource") as CollectionViewSource;

            if (cvs == null)
            {
                return;
            }

            ICollectionView view = cvs.View;
            if (view != null)
            {
                view.Refresh();
            }
        }
        private void SearchAdvance_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                // Clearing the text raises TextChanged, which refreshes the filter so every item
                // shows again.
                searchTextBox.Clear();
            }
        }

        private void TheField_SelectionChanged(object sender, RoutedEventArgs e)
        {
            try
            {
                // The clear button is visible only while the search box holds at least one
                // character.
                if (searchTextBox.Text.Length >= 1)
                {
                    ClearSearchAdvance.Visibility = Visibility.Visible;
                }
                else
                {
                    ClearSearchAdvance.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectwebapplication", "TheField_SelectionChanged", ex.Message);
            }
        }

        private void ClearSearchAdvance_Click(object sender, RoutedEventArgs e)
        {
            searchTextBox.Clear();

        }


        private void RefreshSearchadvance_Click(object sender, RoutedEventArgs e)
        {
            CollectionViewSourceRefresh();
        }



        /// <summary>
        /// Empties the collection, swaps item style, view and items panel for the chosen layout,
        /// then reloads the agent's web applications so the list is refilled under the new layout.
        /// </summary>
        private void tbChangeView_Click(object sender, RoutedEventArgs e)
        {
            try
            {
               
                WebApplicationViewModel webApplicationModel = DataContext as WebApplicationViewModel;

                webApplicationModel.WebApplicationModel.Clear();

                if (tbChangeView.IsChecked.Value)
                {
                    // Tile layout drops the GridView and wraps items in a VirtualizingWrapPanel;
                    // disabling the horizontal scrollbar is what makes the items wrap onto new
                    // rows.
                    WebAppListBox.ItemContainerStyle = FindResource("TileViewSiteStyle") as Style;
                    WebAppListBox.View = null;
                    var itemPanelTemplate = new FrameworkElementFactory(typeof(VirtualizingWrapPanel));
                    var Template = new ItemsPanelTemplate { VisualTree = itemPanelTemplate };
                    WebAppListBox.ItemsPanel = Template;
                    ScrollViewer.SetHorizontalScrollBarVisibility(WebAppListBox, ScrollBarVisibility.Disabled);
                    ScrollViewer.SetVerticalScrollBarVisibility(WebAppListBox, ScrollBarVisibility.Auto);
                }
                else
                {
                    // Detailed layout restores webAppGridView with a vertical
                    // VirtualizingStackPanel and allows scrolling in both directions.
                    WebAppListBox.ItemContainerStyle = FindResource("DetailedViewSiteStyle") as Style;
                    WebAppListBox.View = webAppGridView;
                    ScrollViewer.SetHorizontalScrollBarVisibility(WebAppListBox, ScrollBarVisibility.Auto);
                    ScrollViewer.SetVerticalScrollBarVisibility(WebAppListBox, ScrollBarVisibility.Auto);
                    var itemPanelTemplate = new FrameworkElementFactory(typeof(VirtualizingStackPanel));
                    var Template = new ItemsPanelTemplate { VisualTree = itemPanelTemplate };
                    WebAppListBox.ItemsPanel = Template;
                }
                // The Connect and parameterless constructors never set SelectedAgentModel, so the
                // agent list's selection is used instead and then kept.
                if (SelectedAgentModel == null)
                {
                    SelectedAgentModel = agentSettings.AgentListBox.SelectedItem as AgentViewModel;
                }
                CallWebApplications(SelectedAgentModel);
               
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectwebapplication", "tbChangeView_Click", ex.Message);
            }
        }
        #endregion
        /// <summary>
        /// Used by the tile template, where the button's TemplatedParent is a ContentPresenter
        /// rather than a ListBoxItem.
        /// </summary>
        private void WebApp_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Button button = sender as Button;
                ContentPresenter cp = button.TemplatedParent as ContentPresenter;
                WebApplicationModel model = cp.Content as WebApplicationModel;
                NavigateSelectSiteCollectionPage(model);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectWebApplication", "Button_Click", ex.Message);
            }
        }



        private void BackButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Expands the agent list panel before returning, so the previous page shows the
                // list open.
                agentSettings.agentListStackPanel.IsExpanded = true;
                this.NavigationService.GoBack();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectWebApplication", "modifyReport_Click", ex.Message);
            }
        }
        /// <summary>
        /// This event is used to set the  GridView column width dynamically.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void WebAppListBox_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            SetlstSPContentViewColumnWidth();
        }
        /// <summary>
        /// Every column except the first gets an equal share of the list's width; the first keeps
        /// its own width. Example: ActualWidth 900 with 4 columns sets columns 1 to 3 to 225 each.
        /// Nothing changes while the width is still 0, before layout.
        /// </summary>
        private void SetlstSPContentViewColumnWidth()
        {
            try
            {
                GridView gv = WebAppListBox.View as GridView;
                Double Width = WebAppListBox.ActualWidth;

                if (Width > 0)
                {
                    for (int i = 0; i < gv.Columns.Count; i++)
                    {
                        if (i != 0)
                        {
                            gv.Columns[i].Width = Width / gv.Columns.Count;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "SetlstSPContentViewColumnWidth", ex.Message);
            }
        }
    }
}
