/*
 * Handles the main window's agent buttons. Ping, unregister and reprovision each find the tab
 * tagged ConnectAgent, store its AgentConnect control in the shared agentConnect field, read the
 * agent view model selected in the grid, and act on that agent's server name and port. Reads and
 * writes of controls run inside Dispatcher.BeginInvoke delegates that are awaited, so each step
 * finishes before the next step uses its result. Unregister deletes the agent's farm records from
 * the database, reprovision hands the agent to ProvisionManager, and both then reload the grid.
 * DeleteAllSnapshots removes the history folder for each snapshot entry, reloads the list and
 * clears the tab selection.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// The interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : IActions
    {
        /// <summary>
        /// Asynchronoulsy pings an agent.
        /// </summary>
        /// <param name="sender">Object that holds the sender information.</param>
        /// <param name="e">Object that holds the event information.</param>
        private async void pingAgent_Click(object sender, RoutedEventArgs e)
        {
            // Declared outside the delegate so the tab search, which runs on the UI thread, can
            // pass its result back to the rest of the handler.
            System.Windows.Controls.TabItem theTabItem = null;

            // Awaiting the DispatcherOperation waits until the delegate has run, so agentConnect
            // is already set when it is tested below.
            await this.Dispatcher.BeginInvoke(
            new Action(delegate () {
                // If several tabs carry the ConnectAgent tag, the last one wins. If none does,
                // theTabItem stays null and agentConnect is set to null.
                foreach (System.Windows.Controls.TabItem tabItem in taskTabs.Items)
                {
                    if (tabItem.Tag != null)
                    {
                        // Every non-null Tag on these tabs must be an ActionType, because the
                        // unboxing cast throws for a value of any other type.
                        if ((Pelvera.SPInsight.UserControls.ActionType)tabItem.Tag == Pelvera.SPInsight.UserControls.ActionType.ConnectAgent)
                        {
                            theTabItem = tabItem;
                        }
                    }
                }

                // Cast the content of the tab item as instance of the "AgentConnect" user control.
                agentConnect = theTabItem != null ? theTabItem.Content as Pelvera.SPInsight.UserControls.AgentConnect : null;
            }));

            // agentConnect is a field shared by all three handlers, so this test reads whatever
            // the tab search just stored in it.
            if (agentConnect != null)
            {
                string serverName = null;
                string portNumber = null;
                Pelvera.SPInsight.Core.Communication.Binding connectionBinding = null;
                bool isConnected = false;

                Pelvera.SPInsight.Core.Models.ViewModels.ProvisionAgentViewModel provisionAgent = null;

                await this.Dispatcher.BeginInvoke(
                new Action(delegate () {
                    // The grid's selection is read on the UI thread. A selection that is not a
                    // ProvisionAgentViewModel gives null, which leads to the prompt below.
                    provisionAgent = agentConnect.connectedAgentsGrid.SelectedItem as Pelvera.SPInsight.Core.Models.ViewModels.ProvisionAgentViewModel;
                }));

                if (provisionAgent != null)
                {
                    serverName = provisionAgent.ServerName;
                    portNumber = provisionAgent.Port;
                    connectionBinding = new Core.Communication.Binding();

                    // Builds a proxy for the selected server and port and asks whether the agent
                    // answers. The answer only decides which status text is written to the view
                    // model.
                    isConnected = connectionBinding.CreateProxy(serverName, portNumber).IsAgentAvailable();

                    if (isConnected)
                    {
                        provisionAgent.status = "Connected";
                    }
                    else
                    {
                        provisionAgent.status = "Not Connected";
                    }

                    // Assigns the same view model back as the grid's selection, on the UI thread,
                    // after its status text has changed.
                    Action updateAgentView = delegate () {
                        agentConnect.connectedAgentsGrid.SelectedItem = provisionAgent;
                    };

                    await this.Dispatcher.BeginInvoke(updateAgentView);

                    System.Windows.MessageBox.Show("Agent established");
                }
                else
                {
                    System.Windows.MessageBox.Show("please select an agent to ping");
                }
            }
        }

        /// <summary>
        /// Removes the selected agent's farm from the database, together with the farm's web
        /// applications and agents, then reloads the agent grid. Any exception, including one
        /// raised during the tab search, is written to the error log and not shown to the user.
        /// </summary>
        private async void unregisterAgent_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                System.Windows.Controls.TabItem agentTabItem = null;
                bool isAgentConnectTabAvailable = false;
                // Reading taskTabs.Items must happen on the UI thread, hence the dispatcher call.
                await this.Dispatcher.BeginInvoke(
                new Action(delegate () {
                    // Unlike the ping handler, this one has no null check: if no tab is tagged
                    // ConnectAgent, agentTabItem stays null, reading its Content throws, and the
                    // outer catch logs the exception.
                    foreach (System.Windows.Controls.TabItem tabItem in taskTabs.Items)
                    {
                        if (tabItem.Tag != null)
                        {
                            if ((Pelvera.SPInsight.UserControls.ActionType)tabItem.Tag == Pelvera.SPInsight.UserControls.ActionType.ConnectAgent)
                            {
                                isAgentConnectTabAvailable = true;
                                agentTabItem = tabItem;
                            }
                            else
                            {
                                isAgentConnectTabAvailable = false;
                            }
                        }
                    }

                    agentConnect = agentTabItem.Content as Pelvera.SPInsight.UserControls.AgentConnect;
                }));

                if (agentConnect != null)
                {
                    Pelvera.SPInsight.Core.Models.ViewModels.ProvisionAgentViewModel provisionAgent = null;

                    await this.Dispatcher.BeginInvoke(
                    new Action(delegate () {
                        provisionAgent = agentConnect.connectedAgentsGrid.SelectedItem as Pelvera.SPInsight.Core.Models.ViewModels.ProvisionAgentViewModel;
                    }));

                    if (provisionAgent != null)
                    {
                        try
                        {
                            // The connection string comes from DBConnectionString, and the context
                            // is disposed when the using block ends.
                            Pelvera.SPInsight.Core.Models.DataModels.DBConnectionString dbString = new Pelvera.SPInsight.Core.Models.DataModels.DBConnectionString();
                            string connectionString = dbString.GetConnectionString();
                            using (Pelvera.SPInsight.Core.Models.DataModels.SharePointContext dbContext = new Pelvera.SPInsight.Core.Models.DataModels.SharePointContext(connectionString))
                            {
                                // FirstOrDefault yields null when no farm has an agent matching the
                                // selected server and port, and the next line throws into the
                                // catch below.
                                Pelvera.SPInsight.Core.Models.DataModels.ProvisionFarm farm = dbContext.ProvisionFarms.FirstOrDefault(f => f.ProvisionAgents.Any(m => m.ServerName == provisionAgent.ServerName && m.Port == provisionAgent.Port));

                                // Removal goes in stages: web applications first, then agents,
                                // then the farm, with each stage committed by its own SaveChanges.
                                // The farm therefore has no dependent rows left when it is
                                // deleted.
                                var connectedWebApplicationAgents = farm.ProvisionWebApplications;
                                dbContext.ProvisionWebApplications.RemoveRange(connectedWebApplicationAgents);
                                dbContext.SaveChanges();

                                var connectedAgents = farm.ProvisionAgents;
                                dbContext.ProvisionAgents.RemoveRange(connectedAgents);
                                dbContext.SaveChanges();

                                dbContext.ProvisionFarms.Remove(farm);
                                dbContext.SaveChanges();

                                // Reloads the grid from the database so the removed agent no
                                // longer appears.
                                agentConnect.LoadConnectedAgents();
                            }
                        }
                        catch (Exception ex)
                        {
                            // Log this exception.
                            Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "unregisterAgent_Click", ex.Message);
                        }
                    }
                    else
                    {
                        System.Windows.MessageBox.Show("please select an agent to unregister");
                    }
                }
            }
            catch(Exception ex)
            {
                // Log this exception.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "unregisterAgent_Click", ex.Message);
            }
        }

        /// <summary>
        /// Sends a reprovision request for the selected agent through ProvisionManager, then
        /// reloads the agent grid. Exceptions, including one from a missing ConnectAgent tab, are
        /// caught here and produce no message or log entry.
        /// </summary>
        private async void reprovisionAgent_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                System.Windows.Controls.TabItem theTabItem = null;

                await this.Dispatcher.BeginInvoke(
                new Action(delegate () {
                    foreach (System.Windows.Controls.TabItem tabItem in taskTabs.Items)
                    {
                        if (tabItem.Tag != null)
                        {
                            if ((Pelvera.SPInsight.UserControls.ActionType)tabItem.Tag == Pelvera.SPInsight.UserControls.ActionType.ConnectAgent)
                            {
                                theTabItem = tabItem;
                            }
                        }
                    }

                    // Cast the content of the tab item as instance of the "AgentConnect" user control.
                    agentConnect = theTabItem.Content as Pelvera.SPInsight.UserControls.AgentConnect;
                }));

                if (agentConnect != null)
                {
                    Pelvera.SPInsight.Utilities.ProvisionManager provisionTaskManager = new Pelvera.SPInsight.Utilities.ProvisionManager();

                    Pelvera.SPInsight.Core.Models.ViewModels.ProvisionAgentViewModel provisionAgent = null;

                    await this.Dispatcher.BeginInvoke(
                    new Action(delegate () {
                        provisionAgent = agentConnect.connectedAgentsGrid.SelectedItem as Pelvera.SPInsight.Core.Models.ViewModels.ProvisionAgentViewModel;
                    }));

                    if (provisionAgent != null)
                    {
                        string serverName = provisionAgent.ServerName;
                        string portNumber = provisionAgent.Port;
                        // The farm type is fixed to Source for every reprovision started from this
                        // button.
                        Pelvera.SPInsight.Core.Models.DataModels.SPFarmType farmType = Pelvera.SPInsight.Core.Models.DataModels.SPFarmType.Source;
                        provisionTaskManager.ReProvisionMessage(serverName, portNumber, farmType);
                        // Reloads the agent grid after the request so it reflects the
                        // reprovisioned agent.
                        agentConnect.LoadConnectedAgents();
                    }
                    else
                    {
                        System.Windows.MessageBox.Show("please select an agent to reprovision");
                    }
                }
            }
            catch(Exception ex)
            {

            }
        }

        /// <summary>
        /// ItemsCount must not exceed the number of entries in the snapshot list (snapshotList), or the
        /// lookup by index throws. Zero or a negative count skips deletion and reload but still
        /// clears the tab selection.
        /// </summary>
        private async Task DeleteAllSnapshots(int ItemsCount)
        {
            // A count of zero or less skips both the deletion loop and the reload below.
            if (ItemsCount > 0)
            {
                // Example: with ItemsCount 3, entries 0, 1 and 2 each have their history folder
                // deleted. A failure on one entry is caught, and the loop moves on to the next
                // entry.
                for (int i = 0; i < ItemsCount; i++)
                {
                    try
                    {
                        string activityTag = string.Empty;

                        // Because the dispatcher operation is awaited, the delegate reads
                        // snapshotList.Items[i] before the loop advances i, so each pass sees its
                        // own index.
                        await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(
                            delegate ()
                            {
                                activityTag = this.ExtractActivityTag(snapshotList.Items[i]);
                            }
                            ));

                        // The activity tag extracted from the list entry names the task history
                        // folder that is deleted.
                        Pelvera.SPInsight.Core.TaskManagerBase.DeleteTaskHistoryFolder(activityTag, true);
                    }
                    catch(Exception rex)
                    {

                    }
                }

                // The list is reloaded once, after all deletions, not once per item.
                this.LoadAllSnapshot();
            }

            // Clearing the tab selection runs whether or not anything was deleted.
            await this.Dispatcher.BeginInvoke(
            new Action(delegate () {
                taskTabs.SelectedIndex = -1;
            }));
        }
    }
}
