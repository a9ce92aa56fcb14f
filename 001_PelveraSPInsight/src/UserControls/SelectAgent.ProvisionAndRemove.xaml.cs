/*
 * Handles the page's buttons for checking and provisioning an agent, removing the app database
 * settings, refreshing the SharePoint context and removing a favourite site collection. The agent
 * or favourite is taken from the Content of the clicked button's templated parent. Each removal
 * asks for confirmation through CloseAction, then clears or reloads the page's shared
 * siteCollections and favourites collections and rebinds the lists that show them. The agent check
 * runs in a background task and goes back to the UI thread through the Dispatcher for icon, brush
 * and provisioning changes. Most handlers catch failures and write them to the active error log
 * rather than rethrowing.
 */
namespace Pelvera.SPInsight.UserControls
{
    using System;
    using System.Collections.Generic;
    using System.Data.Entity;
    using System.IO;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Timers;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;
    using De.TorstenMandelkow.MetroChart;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Core.Communication;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.SPInsight.Utilities;
    using Pelvera.Windows.Application;
    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Interaction logic for SelectAgent.xaml.
    /// </summary>
    public partial class SelectAgent : Page
    {
        #region "Provision"

        /// <summary>
        /// click event for the provision button of an agent.
        /// </summary>
        /// <param name="sender">sender object.</param>
        /// <param name="e">click event.</param>
        private async void ProvisionAgent_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Button button = sender as Button;
                // If sender is not a Button, button is null, and the resulting exception is caught
                // by the outer handler and logged.
                ContentPresenter item = button.TemplatedParent as ContentPresenter;
                AgentViewModel provisionAgent = null;
                // Content is read through an awaited dispatcher operation, so provisionAgent is
                // set before the background task starts.
                await this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    provisionAgent = item.Content as AgentViewModel;
                }));

                // The task is not awaited, so the handler returns at once. Failures inside it are
                // handled by the task's own catch blocks, not by the outer one.
                Task.Run(async () =>
                {
                    if (provisionAgent != null)
                    {
                        try
                        {
                            // Name and port are copied into locals before the proxy is built from
                            // them.
                            string agentName = provisionAgent.AgentName;
                            string port = provisionAgent.Port;
                            var binding = new Binding();
                            // A failure while building the proxy or calling it, or a false result,
                            // is caught below and marks the agent "Not Connected".
                            var result = binding.CreateProxy(agentName, port).IsAgentAvailable();
                            if (result)
                            {
                                // The status is set here, off the UI thread. Only the icon and
                                // brush changes below are marshalled to the Dispatcher.
                                provisionAgent.AgentStatus = "Connected";
                            }
                            else
                            {
                                throw new InvalidOperationException("The agent is not available.");
                            }

                            // The icon and brush are set on the UI thread, and the connected brush
                            // is applied only when the availability check returned true.
                            await this.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                provisionAgent.AgentIconSource = "/DockitSPMgr;Component/Images/alliance_work_16_h.png";
                                provisionAgent.StatusBrush = System.Windows.Application.Current.FindResource("ConnectedBrush") as LinearGradientBrush;
                            }));

                            // A provisioning failure that reaches this await is logged here rather
                            // than by the enclosing catch, so the agent keeps its Connected status
                            // and brush.
                            try
                            {
                                await this.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    this.ProvisionAgent();
                                }));
                            }
                            catch (Exception ex)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "pingButton_Click", ex.Message);
                            }
                        }
                        catch (Exception)
                        {
                            // Reached when building the proxy, the availability call or the UI
                            // update throws, including the exception thrown for a false result.
                            provisionAgent.AgentStatus = "Not Connected";
                            // This dispatcher call is not awaited, so the task ends without
                            // waiting for the error brush to be applied.
                            this.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                provisionAgent.AgentIconSource = "/DockitSPMgr;Component/Images/alliance_work_16_h.png";
                                provisionAgent.StatusBrush = System.Windows.Application.Current.FindResource("ErrorBrush") as LinearGradientBrush;
                            }));
                        }
                    }
                    else
                    {
                        // Reached when the templated parent's Content was not an AgentViewModel.
                        // The message box is shown on the UI thread.
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            MessageBox.Show("please select atleast one agent. for ping operation");
                        }));
                    }
                });
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "pingButton_Click", ex.Message);
            }
        }


        #endregion "Provision"

        #region "Context Sql Server"

        /// <summary>
        /// Event handler for remove button's click event.
        /// It removes selected Datasource item irrespective of cascade 
        /// so please make sure you check and confirm before using this method.
        /// </summary>
        /// <param name="sender">sender object.</param>
        /// <param name="e">mouse event.</param>
        private async void SqlremoveButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The cached SQL context is cleared before the dialog, so it stays null even when
                // the user answers No.
                this.sqlContext = null;
                ConfigurationSettings instance = ConfigurationSettings.CreateInstance(false);
                // A null settings instance skips the whole removal without a prompt.
                if (instance != null)
                {
                    MessageBoxResult dialogResult = this.CloseAction($"Are you sure you want to remove the App Database '{instance.SourceSQL.DatabaseName}' from SQL Server ?" + " You will not be able to use Dockit SharePoint Manager to run your reports.", 160);
                    // Only Yes goes ahead with the removal; a dialog closed without a choice does not.
                    if (dialogResult == MessageBoxResult.Yes)
                    {
                        // Hiding the button first prevents a second removal from starting while
                        // the page is being reset.
                        this.removeAppDatabase.Visibility = Visibility.Collapsed;

                        // The flag is set before the two tile calls, so they run with the removal
                        // state already on.
                        this.RemovingAppDatabase = true;
                        this.BuildReportTile();
                        this.PopulateReportTiles();
                        // The existence check skips the delete when no settings file has been
                        // saved.
                        if (System.IO.File.Exists(ConfigurationSettings._filePath + "\\ConfigurationSettings.xml"))
                        {
                            System.IO.File.Delete(ConfigurationSettings._filePath + "\\ConfigurationSettings.xml");
                        }

                        // Loading SQL details only after the file is deleted means the reload runs
                        // without the removed settings file.
                        this.LoadSqlServerDetails(false);
                        this.siteCollections.Clear();
                        this.sharePointContextHeader.Text = "SharePoint Servers";

                        // Each link of the dashboard chain is checked, so the task count is reset
                        // only when the tile view menu exists. Entry 2 is the third menu item.
                        if (this.dashboardView != null && this.dashboardView.dockItTileView != null && this.dashboardView.dockItTileView.Menu != null)
                        {
                            this.dashboardView.dockItTileView.Menu[2].TaskCount = 0;
                        }

                        // Both collections are emptied and then rebound and refreshed, so the
                        // lists redraw from the now-empty data.
                        this.favourites.Clear();
                        this.siteCollectionList.DataContext = this.siteCollections;
                        this.siteCollectionList.Items.Refresh();
                        this.favoritesGrid.DataContext = this.favourites;
                        this.favoritesGrid.Items.Refresh();
                        // Site context tasks run last, after every list has been cleared.
                        this.SiteContextTasks();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "sqlremoveButton_Click", ex.Message);
            }
        }

        #endregion

        #region "Context SharePoint"

        /// <summary>
        /// click event for the update context button.
        /// </summary>
        /// <param name="sender">sender object. </param>
        /// <param name="e">event argument. </param>
        private async void UpdateContextButton_Click(object sender, RoutedEventArgs e)
        {
            // Agent details are awaited before the connected-agent list is loaded, so the list is
            // built from the refreshed details. This handler has no catch of its own.
            await this.LoadAgentDetails();

            this.LoadConnectedAgents(false, false);
        }

        #endregion "Context SharePoint"

        #region "Favorites"

        /// <summary>
        /// removes the selected site collection from the favorites and refreshes the lists.
        /// </summary>
        /// <param name="sender"> sender object. </param>
        /// <param name="e"> click event. </param>
        private async void FavouritesRemoveButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Button button = sender as Button;
                ContentPresenter item = button.TemplatedParent as ContentPresenter;
                ContextInfo favourite = null;
                // A null item or Content causes an exception here, which the catch below logs.
                favourite = item.Content as ContextInfo;
                // The second argument to CloseAction differs from the SQL removal prompt, which
                // passes 160.
                if (this.CloseAction($"Are you sure you want to remove the site collection '{favourite.webTitle}' from Favorites section?", 130) == MessageBoxResult.Yes)
                {
                    DBConnectionString dbConnection = new DBConnectionString();
                    string connectionString = dbConnection.GetConnectionString();
                    using (var db = new SharePointContext(connectionString))
                    {
                        // A row must match URL, title, user name and authentication mode. When
                        // several rows match, only the first is removed.
                        Favourites favouriteEntry = await db.Favourites.Where(m => m.Url == favourite.webUrl && m.WebTitle == favourite.webTitle && m.userName == favourite.userName && m.AuthenticationMode == favourite.authentication).FirstOrDefaultAsync();
                        // When no row matches, favouriteEntry is null. Entity Framework's Remove
                        // then throws ArgumentNullException, and the handler logs it without
                        // reloading the lists.
                        db.Favourites.Remove(favouriteEntry);
                        await db.SaveChangesAsync();
                    }

                    // Site collections are reloaded from storage after the save, so the counts
                    // tested below reflect the deletion.
                    this.SiteCollectionLoad();
                    // With at least one site collection the grid view is rebound. With none, the
                    // list view is rebound instead, so the empty collection is still shown.
                    if (this.siteCollections.Count > 0)
                    {
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            this.siteCollectionGridList.ItemsSource = this.siteCollections;
                            this.siteCollectionGridList.Items.Refresh();
                        }));
                    }
                    else
                    {
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            this.siteCollectionList.DataContext = this.siteCollections;
                            this.siteCollectionList.Items.Refresh();
                        }));
                    }

                    // The same pattern is used for favourites: a non-empty collection goes to
                    // favoriteList, and an empty one to favoritesGrid.
                    this.FavoriteWebApplicationLoad();
                    if (this.favourites.Count > 0)
                    {
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            this.favoriteList.DataContext = this.favourites;
                            this.favoriteList.Items.Refresh();
                        }));
                    }
                    else
                    {
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            this.favoritesGrid.DataContext = this.favourites;
                            this.favoritesGrid.Items.Refresh();
                        }));
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure in the lookup, the database delete or the reload lands here and is
                // written to the error log.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectAgent", "favouritesRemoveButton_Click", ex.Message);
            }
        }

        #endregion
    }
}
