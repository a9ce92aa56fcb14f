/*
 * Fills the page's agent list from the provisioned-agent table in the SQL database.
 * LoadConnectedAgents reads each stored agent and scores how far its configuration is done from
 * the IIS and directory settings. It asks the agent over the broadcast service whether it is
 * reachable and for its farm details, then adds or updates the matching entry in the home view
 * model's AgentCollection, keyed on server name and port. LoadAgentDetails fills the same
 * collection with plain disconnected entries and contacts no agent. UI elements are touched
 * through the combo box's dispatcher, and errors are written to the error log rather than thrown.
 */
using System;
using System.Linq;
using System.Windows.Controls;
using System.Threading.Tasks;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;
using System.Data.Entity;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Communication;
using System.ServiceModel;
using System.Windows;
using System.Windows.Threading;
namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for SelectAgent.xaml
    /// </summary>
    public partial class SelectAgent : Page
    {
        /// <summary>
        /// Builds or refreshes one AgentCollection entry per provisioned agent, then binds the
        /// collection to the combo box. With IsClearNeeded true the collection is emptied first, so
        /// every entry is rebuilt. Otherwise an entry with the same server name and port is updated
        /// in place, and an agent with a new pair is appended. When the connection string is empty
        /// or the SQL password check fails, the list is left as it is. Changes made to the tracked
        /// agent rows are saved at the end.
        /// </summary>
        public async Task LoadConnectedAgents(bool IsExpandNeed = false, bool IsClearNeeded = false)
        {
            try
            {
                Home home = null;

                // The main window is read on the dispatcher thread, and the await makes sure home
                // is set before use. If the main window is not Home, home stays null,
                // and the first use below throws into the outer catch.
                await comboSelectAgent.Dispatcher.BeginInvoke((Action)delegate
                  {
                      if (Application.Current.MainWindow is Home)
                      {
                          home = Application.Current.MainWindow as Home;
                      }
                  });

                // Both settings objects are read once before the loop and reused for every agent.
                // The checks below skip a null one, so it never adds its 25 points.
                IISSettings iisSettings = IISSettings.CreateInstance(false);
                DirectorySettings adSettings = DirectorySettings.CreateInstance(false);

                DBConnectionString connect = new DBConnectionString();
                string connectionString = connect.GetConnectionString();

                // The && short-circuits, so the password check runs only for a non-empty
                // connection string.
                if (connectionString != "" && CheckPasswordForSql())
                {
                    using (Pelvera.SPInsight.Core.Models.DataModels.SharePointContext db = new SharePointContext(connectionString))
                    {
                        // The database is created when it does not exist yet, so the query below
                        // reads empty tables instead of failing.
                        if (System.Data.Entity.Database.Exists(connectionString) == false)
                        {
                            db.Database.CreateIfNotExists();
                        }


                        // The rows are tracked by the context, so the LicenseType written to each
                        // row below is persisted by SaveChangesAsync after the loop. Ordering by
                        // Id fixes the order in which new entries are appended.
                        var provisionedAgentCollections = db.ProvisionAgents.OrderBy(m => m.Id).ToList();
                        if (IsClearNeeded)
                        {
                            home.HomeViewModel.AgentCollection.Clear();
                        }
                        foreach (var agent in provisionedAgentCollections)
                        {

                            // A fresh view model is built for every row. When an entry for the
                            // same server and port already exists, these values are copied onto
                            // that entry further down instead of replacing it.
                            Pelvera.SPInsight.Core.AgentViewModel provisionAgent = new Core.AgentViewModel();
                            provisionAgent.AgentName = agent.ServerName;
                            provisionAgent.ID = agent.Id;
                            provisionAgent.Port = agent.Port;
                            provisionAgent.Tag = agent.Farm.Id;
                            provisionAgent.FarmType = agent.FarmType;

                            // The brackets around the version stay hidden unless the agent answers
                            // with its details.
                            provisionAgent.SPVersionBracketsVisibility = Visibility.Collapsed;

                            #region set farm type colour

                            // A farm type outside these five cases leaves Color unset.
                            switch (provisionAgent.FarmType)
                            {

                                case "Production":
                                    provisionAgent.Color = "#C8FF8A";
                                    break;
                                case "UAT":
                                    provisionAgent.Color = "#FFAC91";
                                    break;
                                case "Development":
                                    provisionAgent.Color = "#FF8F3E";
                                    break;
                                case "Test":
                                    provisionAgent.Color = "#739BFF";
                                    break;
                                case "QA":
                                    provisionAgent.Color = "#3EECFF";
                                    break;

                            }

                            #endregion

                            #region calculate how much the configuration is completed

                            // Progress starts at 50 for a view model whose progress is still 0. It
                            // gains 25 for each of the IIS and directory settings that list this
                            // server, so it ends at 50, 75 or 100. For example, an agent found
                            // only in the IIS log list ends at 75.
                            if (provisionAgent.SettingsProgress == 0)
                            {
                                provisionAgent.SettingsProgress = 50;
                            }

                            if (iisSettings != null)
                            {
                                // The IIS and directory checks match on the agent's server name.
                                if (iisSettings.IISLogList.Where(m => m.AgentName == provisionAgent.AgentName).Count() > 0)
                                {
                                    provisionAgent.SettingsProgress = provisionAgent.SettingsProgress + 25;
                                }
                            }

                            if (adSettings != null)
                            {
                                if (adSettings.ADSettingsInfoList.Where(m => m.AgentName == provisionAgent.AgentName).Count() > 0)
                                {
                                    provisionAgent.SettingsProgress = provisionAgent.SettingsProgress + 25;
                                }
                            }

                            #endregion

                            string serverName = agent.ServerName;
                            string port = agent.Port;
                            // Any failure from here on lands in the catch below and marks the
                            // agent as not connected. That includes an unreachable host, a key
                            // missing from the details dictionary and a non-numeric licence value.
                            Binding channel = new Binding();
                            try
                            {
                                using (IBroadcastService proxy = channel.CreateProxy(serverName, port))
                                {
                                    // When the agent reports itself unavailable, its status and
                                    // visibility fields keep their defaults, but the entry is
                                    // still added or updated below.
                                    if (proxy.IsAgentAvailable())
                                    {
                                        provisionAgent.AgentStatus = "Connected";

                                        Dictionary<string, string> dataServiceList = proxy.GetAgentDetails();
                                        ((IDisposable)channel.Proxy).Dispose();
                                        // With the details in hand, the channel is released before
                                        // the dictionary is read.
                                        channel.Dispose();
                                        // An empty dictionary leaves the remote fields unset and
                                        // the view fields at their defaults, while the status
                                        // still reads Connected.
                                        if (dataServiceList.Count > 0)
                                        {
                                            provisionAgent.CentralAdminUrl = dataServiceList["Central Admin Url"];
                                            provisionAgent.FarmId = dataServiceList["Farm Id"];
                                            provisionAgent.SharePointVersion = dataServiceList["SharePoint Version"];
                                            // Only the leading major number counts. For example,
                                            // "15.0.4569.1000" gives SharePoint 2013, and any
                                            // non-empty value not starting with 16, 15 or 14 is
                                            // labelled SharePoint 2007. An empty version leaves
                                            // Type unset.
                                            if (provisionAgent.SharePointVersion != "")
                                            {
                                                if (provisionAgent.SharePointVersion.StartsWith("16"))
                                                {
                                                    provisionAgent.Type = "SharePoint 2016";
                                                }
                                                else if (provisionAgent.SharePointVersion.StartsWith("15"))
                                                {
                                                    provisionAgent.Type = "SharePoint 2013";
                                                }
                                                else if (provisionAgent.SharePointVersion.StartsWith("14"))
                                                {
                                                    provisionAgent.Type = "SharePoint 2010";
                                                }
                                                else
                                                {
                                                    provisionAgent.Type = "SharePoint 2007";
                                                }
                                            }
                                            // The licence value is written to the tracked database
                                            // row as well as to the view model, which is why
                                            // SaveChangesAsync runs after the loop.
                                            agent.LicenseType = Convert.ToInt32(dataServiceList["Agent Eval Type"]);
                                            provisionAgent.AgentLicenseType = Convert.ToInt32(dataServiceList["Agent Eval Type"]);
                                            provisionAgent.LicenseType = dataServiceList["Eval Type"];
                                            provisionAgent.AgentId = dataServiceList["Agent Id"];
                                            provisionAgent.Image = "Collapsed";
                                            provisionAgent.ConnectedVisibility = Visibility.Visible;
                                            provisionAgent.DisconnectedVisibility = Visibility.Collapsed;
                                            provisionAgent.LoadingVisibility = Visibility.Collapsed;
                                            provisionAgent.SPVersionBracketsVisibility = Visibility.Visible;

                                            provisionAgent.ProceedButtonVisibility = Visibility.Visible;
                                            provisionAgent.DeleteButtonVisibility = Visibility.Visible;

                                        }


                                    }

                                    // Entries are matched on server name plus port. A new pair is
                                    // appended, while a known pair has its existing object
                                    // updated, which keeps that object and its position in the
                                    // collection.
                                    if (home.HomeViewModel.AgentCollection.Where(m => m.AgentName == provisionAgent.AgentName && m.Port == provisionAgent.Port).Count() == 0)
                                    {
                                        home.HomeViewModel.AgentCollection.Add(provisionAgent);
                                    }
                                    else
                                    {
                                        var selectedItem = home.HomeViewModel.AgentCollection.Where(m => m.AgentName == provisionAgent.AgentName && m.Port == provisionAgent.Port).FirstOrDefault();

                                        selectedItem.AgentId = provisionAgent.AgentId;
                                        selectedItem.AgentName = provisionAgent.AgentName;
                                        selectedItem.AgentStatus = provisionAgent.AgentStatus;
                                        selectedItem.CentralAdminUrl = provisionAgent.CentralAdminUrl;
                                        selectedItem.Color = provisionAgent.Color;
                                        selectedItem.FarmId = provisionAgent.FarmId;
                                        selectedItem.FarmType = provisionAgent.FarmType;
                                        selectedItem.Image = provisionAgent.Image;
                                        selectedItem.LicenseType = provisionAgent.LicenseType;
                                        selectedItem.Port = provisionAgent.Port;
                                        selectedItem.SettingsProgress = provisionAgent.SettingsProgress;
                                        selectedItem.SharePointVersion = provisionAgent.SharePointVersion;
                                        selectedItem.ConnectedVisibility = provisionAgent.ConnectedVisibility;
                                        selectedItem.DisconnectedVisibility = provisionAgent.DisconnectedVisibility;
                                        selectedItem.LoadingVisibility = provisionAgent.LoadingVisibility;
                                        selectedItem.Tag = provisionAgent.Tag;
                                        selectedItem.Type = provisionAgent.Type;
                                        selectedItem.SPVersionBracketsVisibility = provisionAgent.SPVersionBracketsVisibility;
                                        // On update, both buttons are set visible directly rather
                                        // than copied from the fresh view model.
                                        selectedItem.ProceedButtonVisibility = Visibility.Visible;
                                        selectedItem.DeleteButtonVisibility = Visibility.Visible;

                                        selectedItem.AgentLicenseType = provisionAgent.AgentLicenseType;
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // On failure the entry shows as disconnected, with Proceed hidden
                                // and Delete left visible.
                                provisionAgent.AgentStatus = "Not Connected";
                                provisionAgent.ConnectedVisibility = Visibility.Collapsed;
                                provisionAgent.DisconnectedVisibility = Visibility.Visible;
                                provisionAgent.LoadingVisibility = Visibility.Collapsed;
                                provisionAgent.Image = "Collapsed";

                                provisionAgent.ProceedButtonVisibility = Visibility.Hidden;
                                provisionAgent.DeleteButtonVisibility = Visibility.Visible;
                                provisionAgent.SPVersionBracketsVisibility = Visibility.Collapsed;



                                // Any existing entry for the same server and port is removed and
                                // the failed one appended. A disconnected agent therefore moves to
                                // the end of the collection rather than being updated in place.
                                Core.AgentViewModel tempAgentViewModel = home.HomeViewModel.AgentCollection.Where(m => m.AgentName == provisionAgent.AgentName && m.Port == provisionAgent.Port).FirstOrDefault();

                                if (tempAgentViewModel != null)
                                {
                                    home.HomeViewModel.AgentCollection.Remove(tempAgentViewModel);
                                }
                                home.HomeViewModel.AgentCollection.Add(provisionAgent);


                                // Two log entries are written: first the exception details, then a
                                // line naming the agent's id and server.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentConnect", "LoadConnectedAgent", new object[]
                                {
                                   "Error Message", 
                                   ex.Message,
                                   ex.StackTrace,
                                   ex.TargetSite.Name
                                });


                                ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentConnect", "LoadConnectedAgent", new object[]
                                {
                                   string.Format("Unable to connect to the agent {0} belonging to {1}", agent.AgentId, agent.ServerName),
                                   ex.Message
                                });



                            }
                        }

                        // The collection is bound on the UI thread once every agent has been
                        // processed. RefreshAgentList then receives the same collection.
                        await comboSelectAgent.Dispatcher.BeginInvoke((Action)delegate
                        {
                            comboSelectAgent.ItemsSource = home.HomeViewModel.AgentCollection;
                        });

                        RefreshAgentList(home.HomeViewModel.AgentCollection);

                        // The hide column is shown, 20 units wide, only when HideSettings is
                        // non-null and holds at least one item. A null or empty HideSettings
                        // collapses it to width 0.
                        if (enableVshield.HideSettings != null)
                        {
                            if (enableVshield.HideSettings.Count > 0)
                            {
                                await comboSelectAgent.Dispatcher.BeginInvoke((Action)delegate
                                {
                                    gridHide.Visibility = Visibility.Visible;
                                    columnHide.Width = new GridLength(20);
                                });
                            }
                            else
                            {
                                await comboSelectAgent.Dispatcher.BeginInvoke((Action)delegate
                                {
                                    gridHide.Visibility = Visibility.Collapsed;
                                    columnHide.Width = new GridLength(0);
                                });
                            }
                        }
                        else
                        {
                            await comboSelectAgent.Dispatcher.BeginInvoke((Action)delegate
                            {
                                gridHide.Visibility = Visibility.Collapsed;
                                columnHide.Width = new GridLength(0);
                            });
                        }

                        // This saves the LicenseType values copied from the agents onto the
                        // tracked rows.
                        await db.SaveChangesAsync();

                    }

                }

            }
            catch (Exception ex)
            {
                // Only the message is logged. The list keeps whatever state it had reached when
                // the error occurred.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "LoadConnectedAgents", ex.Message);
            }

        }

        /// <summary>
        /// Rebuilds the collection from scratch with one disconnected placeholder per provisioned
        /// agent and contacts no agent. Unlike LoadConnectedAgents, it awaits the password check
        /// that also loads settings. It reads rows without tracking, saves nothing and does not
        /// bind the combo box.
        /// </summary>
        public async Task LoadAgentDetails()
        {
            try
            {

                DBConnectionString connect = new DBConnectionString();
                string connectionString = connect.GetConnectionString();
                if (connectionString != "")
                {
                    if (await CheckPasswordForSqlWithSettingsLoad())
                    {
                        using (Pelvera.SPInsight.Core.Models.DataModels.SharePointContext db = new SharePointContext(connectionString))
                        {
                            if (System.Data.Entity.Database.Exists(connectionString) == false)
                            {
                                db.Database.CreateIfNotExists();
                            }

                            // AsNoTracking reads the rows as plain copies, since nothing is
                            // written back. There is no OrderBy, so entries follow the order the
                            // query returns.
                            var provisionedAgentCollections = db.ProvisionAgents.AsNoTracking().ToList();
                            // Clearing happens only after the query has succeeded, so a failed
                            // read leaves the old list in place.
                            Home.HomeViewModel.AgentCollection.Clear();

                            foreach (var agent in provisionedAgentCollections)
                            {

                                Pelvera.SPInsight.Core.AgentViewModel provisionAgent = new Core.AgentViewModel();
                                provisionAgent.AgentName = agent.ServerName;
                                provisionAgent.ID = agent.Id;
                                provisionAgent.Port = agent.Port;
                                provisionAgent.Tag = agent.Farm.Id;
                                provisionAgent.AgentStatus = "Not Connected";
                                // Image is "Visible" here. LoadConnectedAgents sets it to
                                // "Collapsed" for agents that answer with details and for agents
                                // that fail.
                                provisionAgent.Image = "Visible";
                                provisionAgent.DisconnectedVisibility = Visibility.Visible;
                                provisionAgent.ConnectedVisibility = Visibility.Collapsed;
                                provisionAgent.LoadingVisibility = Visibility.Collapsed;

                                // Two rows with the same server and port produce a single entry,
                                // and the first one read wins.
                                if (Home.HomeViewModel.AgentCollection.Where(m => m.AgentName == provisionAgent.AgentName && m.Port == provisionAgent.Port).Count() == 0)
                                {
                                    Home.HomeViewModel.AgentCollection.Add(provisionAgent);
                                }

                            }

                        }

                    }
                }

            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "LoadAgentDetails", ex.Message);
            }
        }


    }

}
