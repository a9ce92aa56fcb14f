/*
 * Shows the site collections of the farm behind the chosen agent, filtered to one web application,
 * and starts a connection to the site the user picks. LoadSiteDetails reads the site rows from the
 * database on a worker task and fills the view model's SiteCollectionModel collection. It runs
 * when the page or the list loads, when the agent selection changes and when the view is switched.
 * A shared loadVersion counter, guarded by the view model's lock, makes sure only the newest load
 * changes that collection. Picking a site goes through NavigateToDashBoard, which uses a
 * remembered favourite login when its profile still exists and otherwise opens the ContextLogin
 * dialog. The page exposes its panels and state through internal members so that ConnectAgent and
 * the dialog can drive it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.Entity;
using System.Diagnostics;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Navigation;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.Models;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.ViewModel;
using Pelvera.Windows.Application.Logging;
using Button = System.Windows.Controls.Button;
using CollectionViewSource = System.Windows.Data.CollectionViewSource;
using FilterEventArgs = System.Windows.Data.FilterEventArgs;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for SelectSiteCollection.xaml
    /// </summary>
    public partial class SelectSiteCollection : Page
    {
       
        /// <summary>
        /// Creates the page without a welcome page, agent control or web application, so
        /// LoadSiteDetails finds no agent to read from and the list stays empty.
        /// </summary>
        public SelectSiteCollection()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Takes the web application control and the agent control from the welcome page, so
        /// LoadSiteDetails can read the chosen agent from either one. Each change of agent reloads
        /// the list, and the first Loaded event does the initial fill. The Title of webAppModel
        /// decides which web application's sites are shown.
        /// </summary>
        public SelectSiteCollection(WelcomePage welcomePage, WebApplicationModel webAppModel)
        {
            InitializeComponent();
            this.welcomePage = welcomePage;
            this.webAppModel = webAppModel;
            selectWebApplication = welcomePage.selectWebAppControl;
            agentSettings = welcomePage.agentSettingsControl;
           

            welcomePage.agentSettingsControl.agentManager.SelectionChanged += new SelectionChangedEventHandler(dashBoard_SelectionChanged);

            Loaded += new RoutedEventHandler(dashBoard_Loaded);
        }
        /// <summary>
        /// Used without a welcome page or web application. The agent comes from agentManager's
        /// selected item, and because webAppModel stays null, LoadSiteDetails matches only web
        /// applications whose Title is the empty string.
        /// </summary>
        public SelectSiteCollection(SelectAgent agentSettings)
        {
            InitializeComponent();
            this.agentSettings = agentSettings;
            agentSettings.agentManager.SelectionChanged += new SelectionChangedEventHandler(dashBoard_SelectionChanged);

            Loaded += new RoutedEventHandler(dashBoard_Loaded);
        }

        /// <summary>
        /// Set only by the welcome-page constructor. When present, LoadSiteDetails takes the agent
        /// from it instead of from agentSettings.
        /// </summary>
        SelectWebApplication selectWebApplication;
        internal SelectAgent agentSettings;
        WebApplicationModel webAppModel;
        /// <summary>
        /// The agent used by the most recent load. LoadSiteDetails writes it from the worker task
        /// and reads its Tag as the farm id and its Color for each row.
        /// </summary>
        AgentViewModel av;
        internal Popup storeLoginPopUp = new Popup();
        internal Popup SwitchPopUp { get; set; }
        internal WelcomePage welcomePage;
        /// <summary>
        /// Holds the single "Switch user" entry that BindSwitchUsers rebuilds each time the options
        /// list loads.
        /// </summary>
        internal List<ConnectedUser> links = new List<ConnectedUser>();
        /// <summary>
        /// Load generation counter. Each call to LoadSiteDetails takes the next number under the
        /// view model's lock, and a worker changes the collection only while its number is still
        /// the latest.
        /// </summary>
        int loadVersion;
        /// <summary>Cancels the connection the ConnectAgent of this page runs (set by ConnectAgent).</summary>
        internal System.Threading.CancellationTokenSource Cts;
        /// <summary>The sign-in dialog NavigateToDashBoard opens; ConnectAgent closes it once connecting starts.</summary>
        internal ContextLogin credentialDialog;
        // ConnectAgent's names for this page's parts: the site list, the title, the connecting panel,
        // the chosen site, the agent list and the sign-in pop-up.
        internal Grid ContentPanel { get { return gridRecentlyConnected; } }
        internal StackPanel MessagePanel { get { return stackTitle; } }
        internal StackPanel SPLC { get { return userDetails; } }
        /// <summary>
        /// Null when nothing is selected or the selection is not a SiteCollectionModel.
        /// </summary>
        internal SiteCollectionModel selectedSite { get { return siteListBox.SelectedItem as SiteCollectionModel; } }
        internal SelectAgent switchContext { get { return agentSettings; } }
        internal Popup popup { get { return storeLoginPopUp; } }
        // Resources/Generic's names for the site list and the chosen site.
        internal System.Windows.Controls.ListView siteCollectionList { get { return siteListBox; } }
        internal SiteCollectionModel siteCollection { get { return selectedSite; } }

        #region Events

        /// <summary>
        /// Any change of agent in the agent control reloads the site list for the new agent.
        /// </summary>
        private void dashBoard_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            LoadSiteDetails();
        }

        /// <summary>
        /// Starts in the detailed view, fills the list, sizes the columns and selects the first
        /// row. The handler then detaches itself, so these steps run only on the first load even if
        /// the page is loaded again after navigation. The selection may land before the worker task
        /// has added any rows.
        /// </summary>
        private void dashBoard_Loaded(object sender, RoutedEventArgs e)
        {
            tbChangeView.IsChecked = false;
            LoadSiteDetails();
            SetlstSPContentViewColumnWidth();
            siteListBox.SelectedIndex = 0;
            Loaded -= new RoutedEventHandler(dashBoard_Loaded);
        }

        /// <summary>
        /// Connects to the selected row on double-click. Any failure is only logged, so the user
        /// stays on the list.
        /// </summary>
        private void siteListBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                var siteCollectionModel = siteListBox.SelectedItem as SiteCollectionModel;

                NavigateToDashBoard(siteCollectionModel, e.OriginalSource as UIElement);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "LoadSiteDetails()", ex.Message);
            }
        }

        /// <summary>
        /// Used by a button inside the detailed row template. The button's templated parent is the
        /// ListViewItem, whose Content is the row's site. If the parent is not a ListViewItem,
        /// nothing happens.
        /// </summary>
        private void naviagteGoButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var me = sender as System.Windows.Controls.Button;
                ListViewItem objListViewItem = me.TemplatedParent as ListViewItem;
                if (objListViewItem != null)
                {
                    var siteCollectionModel = objListViewItem.Content as SiteCollectionModel;
                    NavigateToDashBoard(siteCollectionModel, e.OriginalSource as UIElement);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "naviagteGoButton_Click()", ex.Message);
            }
        }

        /// <summary>
        /// Fills the options list once it is loaded, because BindSwitchUsers needs the list itself
        /// and the popup stored in its Tag.
        /// </summary>
        private void userOptions_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                var lb = sender as ListBox;

                BindSwitchUsers(lb);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "userOptions_Loaded()", ex.Message);
            }
        }

        /// <summary>
        /// Escape empties the search box. The clear then raises TextChanged, which refreshes the
        /// filter so every site shows again.
        /// </summary>
        private void tbSearchSite_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                tbSearchSite.Clear();
            }
        }
        
        /// <summary>
        /// Shows the clear button only while the search box holds at least one character.
        /// </summary>
        private void tbSearchSite_SelectionChanged(object sender, RoutedEventArgs e)
        {
            try
            {
                if (tbSearchSite.Text.Length >= 1)
                {
                    btnSearchClear.Visibility = Visibility.Visible;
                }
                else
                {
                    btnSearchClear.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "TheField_SelectionChanged", ex.Message);
            }
        }

        private void btnSearchClear_Click(object sender, RoutedEventArgs e)
        {
            tbSearchSite.Clear();
        }

        private void btnSearchSite_Click(object sender, RoutedEventArgs e)
        {

            CollectionViewSourceRefresh();
        }

        /// <summary>
        /// Switches between the tile view (checked) and the detailed grid view. The collection is
        /// cleared first and refilled by LoadSiteDetails at the end, so the rows are rebuilt under
        /// the new container style and panel.
        /// </summary>
        private void tbChangeView_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var viewModel = DataContext as MainViewModel;

                viewModel.SiteCollectionModel.Clear();
                if (tbChangeView.IsChecked.Value)
                {
                    // Tile view: with View set to null, the ListView uses its ItemsPanel, here a
                    // wrapping panel. The horizontal scrollbar is turned off so the tiles wrap at
                    // the list's width and scroll only vertically.
                    siteListBox.ItemContainerStyle = FindResource("TileViewSiteStyle") as Style;
                    siteListBox.View = null;
                    FrameworkElementFactory wrapPanel = new FrameworkElementFactory(typeof(VirtualizingWrapPanel));
                    ItemsPanelTemplate template = new ItemsPanelTemplate();
                    template.VisualTree = wrapPanel;
                    siteListBox.ItemsPanel = template;
                    ScrollViewer.SetHorizontalScrollBarVisibility(siteListBox, ScrollBarVisibility.Disabled);
                    ScrollViewer.SetVerticalScrollBarVisibility(siteListBox, ScrollBarVisibility.Auto);
                }
                else
                {
                    // Detailed view: restores the sitegViewColumns GridView and a virtualizing
                    // stack panel, with both scrollbars shown as needed.
                    siteListBox.ItemContainerStyle = FindResource("DetailedViewSiteStyle") as Style;
                    siteListBox.View = sitegViewColumns;
                    ScrollViewer.SetHorizontalScrollBarVisibility(siteListBox, ScrollBarVisibility.Auto);
                    ScrollViewer.SetVerticalScrollBarVisibility(siteListBox, ScrollBarVisibility.Auto);
                    FrameworkElementFactory stackPanel = new FrameworkElementFactory(typeof(VirtualizingStackPanel));
                    ItemsPanelTemplate template = new ItemsPanelTemplate();
                    template.VisualTree = stackPanel;
                    siteListBox.ItemsPanel = template;

                }

                LoadSiteDetails();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "tbChangeView_Click", ex.Message);
            }
        }

        /// <summary>
        /// Selects the row whose template holds the toggle. The selection is cleared first, and
        /// then the row's container is marked selected. A failure, for example a sender outside a
        /// ListViewItem template, is only logged.
        /// </summary>
        private void manageAccount_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var cBox = sender as System.Windows.Controls.Primitives.ToggleButton;
                ListViewItem objListViewItem = cBox.TemplatedParent as ListViewItem;
                siteListBox.SelectedItem = null;
                siteListBox.SelectedItem = objListViewItem;
                objListViewItem.IsSelected = true;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "manageAccount_Click()", ex.Message);
            }
        }

        private void tbSearchSite_TextChanged(object sender, TextChangedEventArgs e)
        {
            CollectionViewSourceRefresh();
        }

        /// <summary>
        /// Refresh re-runs CollectionViewSource_Filter over every site in the
        /// SiteCollectionViewSource resource. Does nothing if the resource or its view is missing.
        /// </summary>
        public void CollectionViewSourceRefresh()
        {
            CollectionViewSource cvs = FindResource("SiteCollectionViewSource") as CollectionViewSource;
            if (cvs == null) return;

            ICollectionView cv = cvs.View;
            if (cv != null) { cv.Refresh(); }
        }

        /// <summary>
        /// Keeps a site when the search text appears anywhere in its Title or URL, ignoring case.
        /// An empty search matches everything, because IndexOf of an empty string returns 0. For
        /// example, "hr" keeps a site titled "HR Portal". If the check throws, for instance on a
        /// null Title, the error is logged and Accepted keeps the event's default value.
        /// </summary>
        private void CollectionViewSource_Filter(object sender, FilterEventArgs e)
        {
            try
            {
                e.Accepted = ((e.Item as SiteCollectionModel).Title.IndexOf(tbSearchSite.Text, StringComparison.OrdinalIgnoreCase) >= 0
                        || (e.Item as SiteCollectionModel).URL.IndexOf(tbSearchSite.Text, StringComparison.OrdinalIgnoreCase) >= 0);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "CollectionViewSource_Filter()", ex.Message);
            }
        }

        #region Grid view


        /// <summary>
        /// Used by a button whose templated parent is a ContentPresenter rather than a
        /// ListViewItem. The site is taken from the presenter's Content.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var me = sender as System.Windows.Controls.Button;
                ContentPresenter objListViewItem = me.TemplatedParent as ContentPresenter;
                var siteCollectionModel = objListViewItem.Content as SiteCollectionModel;
                NavigateToDashBoard(siteCollectionModel, e.OriginalSource as UIElement);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "Button_Click", ex.Message);
            }
        }

        /// <summary>
        /// Each time the list control loads, the site list is reloaded. The version counter keeps
        /// this from mixing its results with another load started at the same moment.
        /// </summary>
        private void siteListBox_Loaded(object sender, RoutedEventArgs e)
        {
            LoadSiteDetails();
        }

        /// <summary>
        /// Returns to the previous page in the navigation journal.
        /// </summary>
        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            this.NavigationService.GoBack();
        }

        #endregion

        /// <summary>
        /// Passes the site's URL to Process.Start so the system opens it with its default handler.
        /// Here the site comes from a ContentPresenter templated parent.
        /// </summary>
        private void btnShowSPSite(object sender, RoutedEventArgs e)
        {
            var me = sender as System.Windows.Controls.Button;
            ContentPresenter objListViewItem = me.TemplatedParent as ContentPresenter;
            var siteCollectionModel = objListViewItem.Content as SiteCollectionModel;
            Process.Start(siteCollectionModel.URL);
        }

        /// <summary>
        /// Same as btnShowSPSite, but for the detailed row template, where the button's templated
        /// parent is a ListViewItem. Nothing happens when it is not one.
        /// </summary>
        private void btnListViewSPUrl_Click(object sender, RoutedEventArgs e)
        {
            var me = sender as System.Windows.Controls.Button;
            ListViewItem objListViewItem = me.TemplatedParent as ListViewItem;
            if (objListViewItem != null)
            {
                var siteCollectionModel = objListViewItem.Content as SiteCollectionModel;
                Process.Start(siteCollectionModel.URL);
            }
        }


        /// <summary>
        /// Pressing the URL text in a detailed row connects to that row's site. This uses the
        /// preview event, so it runs before the list's own mouse handling.
        /// </summary>
        private void SPUrl_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                var me = sender as TextBlock;
                ListViewItem objListViewItem = me.TemplatedParent as ListViewItem;
                if (objListViewItem != null)
                {
                    var siteCollectionModel = objListViewItem.Content as SiteCollectionModel;
                    NavigateToDashBoard(siteCollectionModel, e.OriginalSource as UIElement);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "naviagteGoButton_Click()", ex.Message);
            }
        }

        /// <summary>
        /// Gives every column except the first an equal share of the list width, with the first
        /// column keeping its own width. For example, a width of 900 and 4 columns sets columns 1
        /// to 3 to 225 each. Before layout, ActualWidth is 0 and nothing changes. When View is not
        /// a GridView, the error from the null gView is logged.
        /// </summary>
        private void SetlstSPContentViewColumnWidth()
        {
            try
            {
                GridView gView = siteListBox.View as GridView;
                var w = siteListBox.ActualWidth;
                if (w > 0)
                    for (int i = 0; i < gView.Columns.Count; i++)
                        if (i != 0)
                            gView.Columns[i].Width = (w / gView.Columns.Count);
            }

            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "SetlstSPContentViewColumnWidth", ex.Message);
            }
        }

        /// <summary>
        /// Recomputes the column widths whenever the header changes size, so the columns follow the
        /// list's width.
        /// </summary>
        private void grvColHeading_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            SetlstSPContentViewColumnWidth();
        }

        /// <summary>
        /// Cancels the connection the welcome page's ConnectAgent is running. Nothing happens when
        /// there is no welcome page or no connection control.
        /// </summary>
        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            if (welcomePage != null)
            {
                if (welcomePage.connectAgentControl != null)
                {
                    welcomePage.connectAgentControl.Cts.Cancel();
                }
            }

        }

        #endregion

        #region Methods

        /// <summary>
        /// Starts a fresh load and returns at once, with the work running on a worker task. Returns
        /// without loading when DataContext is not a MainViewModel.
        /// </summary>
        private void LoadSiteDetails()
        {
            var viewModel = DataContext as MainViewModel;
            if (viewModel == null) return;

            // The load runs off the UI thread; the clear and the adds are taken under
            // viewModel._lockLoadSites, and only the latest load changes the collection.
            int version;
            lock (viewModel._lockLoadSites)
            {
                // The increment happens under the same lock the worker uses, so a worker comparing
                // its version never sees a half-updated counter.
                version = ++loadVersion;
            }
            // On the worker, the collection is cleared and each row is added only if this load is
            // still the newest. For example, if loads 1 and 2 start close together, loadVersion
            // becomes 2, so load 1's worker skips its clear and its adds, and only load 2 fills
            // the list.
            Task.Run(async () =>
            {
                lock (viewModel._lockLoadSites)
                {
                    if (version == loadVersion)
                        viewModel.SiteCollectionModel.Clear();
                }

                try
                {
                    // The web application control is preferred when present. Otherwise the agent
                    // list's selected item is read on the UI thread through the Dispatcher, and
                    // the await waits for that read. If neither control is set, av keeps the value
                    // from the previous load.
                    if (selectWebApplication != null)
                    {
                        av = selectWebApplication.SelectedAgentModel;
                    }
                    else if (agentSettings != null)
                    {
                        await Dispatcher.BeginInvoke(new Action(delegate
                        {
                            av = this.agentSettings.agentManager.SelectedItem as AgentViewModel;
                        }));
                    }

                    if (av != null)
                    {

                        #region Methods

                        // The agent's Tag serves as the farm id for the query. The Title of
                        // webAppModel, or an empty string without one, picks the web application
                        // by exact title.
                        int farmId = av.Tag;
                        string Title = "";

                        if (webAppModel != null)
                        {
                            Title = webAppModel.Title;
                        }
                        else
                        {
                            Title = "";
                        }

                        DBConnectionString database = new DBConnectionString();
                        string constr = database.GetConnectionString();

                        using (SharePointContext db = new SharePointContext(constr))
                        {
                            var items1 = from m in db.ProvisionSiteCollections
                                         where m.WebApplication.Farm.Id == farmId && m.WebApplication.Title == Title
                                         select m;

                            foreach (var siteCollection in items1)
                            {
                                try
                                {
                                    var siteCollectionModel = new SiteCollectionModel();

                                    // The UserName and UserNameVisible shown on a row come from
                                    // the first recently connected favourite with the same URL,
                                    // and only if the saved profile for that user still exists. In
                                    // every other case the name is hidden and left empty.
                                    if(db.Favourites.Count() > 0)
                                    {
                                        var fav = from m in db.Favourites
                                                  where m.Url == siteCollection.Url && m.IsRecentlyConnected == true
                                                  select m;

                                        if (fav.Count() > 0)
                                        {
                                            var user = fav.FirstOrDefault();
                                            var profNames = ProfileManagerBase.IsProfileExists(user.userName);
                                            if (profNames)
                                            {
                                                siteCollectionModel.UserNameVisible = Visibility.Visible;
                                                siteCollectionModel.UserName = user.userName;
                                            }
                                            else
                                            {
                                                siteCollectionModel.UserNameVisible = Visibility.Collapsed;
                                                siteCollectionModel.UserName = "";
                                            }
                                        }
                                        else
                                        {
                                            siteCollectionModel.UserNameVisible = Visibility.Collapsed;
                                            siteCollectionModel.UserName = "";
                                        }
                                    }
                                    else
                                    {
                                        siteCollectionModel.UserNameVisible = Visibility.Collapsed;
                                        siteCollectionModel.UserName = "";
                                    }

                                    siteCollectionModel.Title = siteCollection.Title;
                                    siteCollectionModel.URL = siteCollection.Url;
                                    siteCollectionModel.WebApplicationUniqueId = siteCollection.WebApplication.UniqueId;
                                    // Strips the "SPContentDatabase Name=" prefix so only the
                                    // content database's name remains.
                                    siteCollectionModel.SiteCollectionContentDB = siteCollection.SiteCollectionContentDB.Replace("SPContentDatabase Name=", "");
                                    siteCollectionModel.SiteCollectionEmail = siteCollection.SiteCollectionEmail;
                                    siteCollectionModel.SiteCollectionPrimaryAdmin = siteCollection.SiteCollectionPrimaryAdmin;
                                    // Quota values are treated as bytes and turned into whole
                                    // megabytes by integer division. For example, 5,242,880
                                    // becomes 5. Anything below 1,048,576, including 0, becomes 0
                                    // and is shown as "No Quota". Used quota gets the same
                                    // division but always shows the number.
                                    var qno = Convert.ToInt64(siteCollection.SiteCollectionQuota);

                                    var qno5 = qno / (1024 * 1024);
                                    if (qno5 == 0)
                                    {
                                        siteCollectionModel.SiteCollectionQuota = "No Quota";

                                    }
                                    else
                                    {
                                        siteCollectionModel.SiteCollectionQuota = qno5.ToString();
                                    }
                                    var qno1 = Convert.ToInt64(siteCollection.SiteCollectionUsedQuota);
                                    var qno6 = qno1 / (1024 * 1024);
                                    
                                    siteCollectionModel.Color = av.Color;

                                    siteCollectionModel.SiteCollectionUsedQuota = qno6.ToString();
                                    // Adds the row only if no newer load has started since this
                                    // one. A row that fails to build is logged and skipped, and
                                    // the loop goes on to the next site.
                                    lock (viewModel._lockLoadSites)
                                    {
                                        if (version == loadVersion)
                                            viewModel.SiteCollectionModel.Add(siteCollectionModel);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "LoadSiteDetails()", ex.Message, ex.StackTrace);
                                }
                            }
                        }

                        #endregion
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "LoadSiteDetails()", ex.Message, ex.StackTrace);
                }
            });
        }

        /// <summary>
        /// Connects to the given site. If a recently connected favourite exists for its URL and
        /// that user's profile is still stored, the page swaps its list and title for the
        /// connecting panel and lets a new ConnectAgent sign in with the saved user name and
        /// authentication mode. In every other case it opens the ContextLogin dialog modally.
        /// </summary>
        private void NavigateToDashBoard(SiteCollectionModel siteCollectionModel, UIElement e)
        {
            try
            {
                var item = siteListBox.SelectedItem as SiteCollectionModel;
                bool flag = false;

                DBConnectionString database = new DBConnectionString();
                string constr = database.GetConnectionString();

                using (SharePointContext db = new SharePointContext(constr))
                {
                    var fav = from m in db.Favourites
                              where m.Url == siteCollectionModel.URL && m.IsRecentlyConnected == true
                              select m;

                    if (fav.Count() > 0)
                    {
                        try
                        {
                            Favourites user = fav.Select(m => m).FirstOrDefault();
                            var profNames = ProfileManagerBase.IsProfileExists(user.userName);
                            if (profNames)
                            {
                                gridRecentlyConnected.Visibility = Visibility.Collapsed;
                                stackTitle.Visibility = Visibility.Collapsed;
                                userDetails.Visibility = Visibility.Visible;
                                flag = true;
                                // The new ConnectAgent is stored on the welcome page, where
                                // btnClose_Click can find its Cts and cancel the connection.
                                welcomePage.connectAgentControl = new ConnectAgent(this, siteCollectionModel.URL, siteCollectionModel.UserName);

                                welcomePage.connectAgentControl.ConnectUsingRecentCredential(siteCollectionModel.URL, user.userName, user.AuthenticationMode);
                            }
                            else
                            {
                                flag = false;
                            }
                        }
                        catch (Exception ex)
                        {
                            // If the saved-credential path throws, the list and title come back,
                            // the connecting panel is hidden, and the code falls through to the
                            // sign-in dialog.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "siteListBox_MouseDoubleClick()", ex.Message);
                            flag = false;
                            gridRecentlyConnected.Visibility = Visibility.Visible;
                            stackTitle.Visibility = Visibility.Visible;
                            userDetails.Visibility = Visibility.Collapsed;
                        }
                    }
                }

                if (!flag)
                {
                    var mw = System.Windows.Application.Current.MainWindow as Home;
                    // The dialog is also kept in credentialDialog so ConnectAgent can close it
                    // once connecting starts. ShowDialog blocks until the dialog closes.
                    ContextLogin login = credentialDialog = new ContextLogin(this, siteCollectionModel);
                    login.Owner = mw as Home;
                    login.Activate();
                    login.ShowDialog();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "NavigateToDashBoard", ex.Message);
            }
        }

        /// <summary>
        /// Rebuilds the options list with a single "Switch user" entry and keeps the popup stored
        /// in the list's Tag as SwitchPopUp.
        /// </summary>
        private void BindSwitchUsers(ListBox listbox)
        {
            try
            {
                // List<T> sends no change notices, so ItemsSource is cleared before links is
                // assigned again. That makes the final assignment count as a new source, and the
                // list re-reads its items.
                listbox.ItemsSource = null;

                Popup p = listbox.Tag as Popup;
                SwitchPopUp = p;
                ConnectedUser link;
                link = new ConnectedUser();
                link.Image = "../Images/switchUser.png";
                link.Name = "Switch user";
                links.Clear();
                links.Add(link);

                List<ConnectedUser> testCollection = new List<ConnectedUser>();
                listbox.ItemsSource = testCollection;

                listbox.ItemsSource = links;
                

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSiteCollection", "load", ex.Message);
            }
        }


        #endregion


    }
}
