/*
 * Handlers on the SelectAgent page act on an agent chosen in AgentDataGrid: pinging it,
 * reprovisioning it, reporting whether it is available, and deleting its stored farm records. Each
 * handler reads the selection through the page's Dispatcher, does the network or database work
 * (often inside Task.Run), and sends dialog and panel updates back through Dispatcher.BeginInvoke.
 * Availability checks build a proxy from the agent's AgentName and Port. Reprovisioning sends a
 * ProvisionManager message carrying the farm type mapped by GetFarmType. RemoveAgent deletes a
 * farm with its dependent rows and can then reload the agent list and web applications.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Security.Principal;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Utilities;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Communication;

namespace Pelvera.SPInsight.UserControls
{
    public partial class SelectAgent : Page, IDisposable
    {
        /// <summary>
        /// Checks whether the selected agent answers and writes "Connected" or "Not Connected" to
        /// its AgentStatus; exceptions from the selection read or the awaited task are logged, not
        /// rethrown.
        /// </summary>
        private async void PingAgent_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                AgentViewModel provisionAgent = null;

                // Reading SelectedItem through the dispatcher keeps grid access on the UI thread,
                // and awaiting the operation makes sure provisionAgent is set before the task
                // below tests it.
                await this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    provisionAgent = AgentDataGrid.SelectedItem as AgentViewModel;
                }));

                await Task.Run(async () =>
                {
                    if (provisionAgent != null)
                    {
                        string agentName = provisionAgent.AgentName;

                        string port = provisionAgent.Port;

                        Binding selfBinding = new Binding();

                        //ping the selected agent
                        bool isAvailable = selfBinding.CreateProxy(agentName, port).IsAgentAvailable();
                        
                        if (isAvailable)
                        {
                            // AgentStatus is assigned from the worker thread, not through the
                            // dispatcher.
                            provisionAgent.AgentStatus = "Connected";                            
                        }
                        else
                        {
                            provisionAgent.AgentStatus = "Not Connected";                           
                        }                        

                        // The confirmation is shown through the dispatcher after the status has
                        // been written.
                        await this.Dispatcher.BeginInvoke((Action)(() => { MessageBox.Show("Agent established"); }));
                    }
                    else
                    {
                        // This branch runs inside Task.Run, so the message box is shown from a
                        // thread-pool thread rather than through the dispatcher.
                        MessageBox.Show("please select an agent to ping");
                    }
                });
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectAgent", "PingAgent_Click", ex.Message);
            }           
           
        }       
       
        /// <summary>
        /// Sends a reprovision message for the selected agent, then reloads the connected agents;
        /// both steps run on a worker thread.
        /// </summary>
        private async void ReProvisionAgent_Click(object sender, RoutedEventArgs e)
        {
            try
            {

                string agentName;

                string port;

                SPFarmType spFarmType;
                
                AgentViewModel provisionAgent = null;

                // The manager is created before the selection is known and is used only when an
                // agent is selected.
                ProvisionManager provisionManger = new ProvisionManager();

                await this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    provisionAgent = AgentDataGrid.SelectedItem as AgentViewModel;
                }));

                await Task.Run(() =>
                {
                    if (provisionAgent != null)
                    {                        

                        agentName = provisionAgent.AgentName;

                        port = provisionAgent.Port;

                        // GetFarmType maps the view model's FarmType to the SPFarmType enum that
                        // ReProvisionMessage expects.
                        spFarmType = GetFarmType(provisionAgent.FarmType);

                        provisionManger.ReProvisionMessage(agentName, port, spFarmType);
                        
                        // The agent list is reloaded only after ReProvisionMessage returns, on the
                        // same worker thread.
                        LoadConnectedAgents(false, false);
                    }
                    else
                    {
                        MessageBox.Show("please select an agent to reprovision");
                    }
                });
            }
            catch (Exception ex)
            {

                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectAgent", "ReProvisionAgent_Click", ex.Message);
            }
        }
        
        /// <summary>
        /// Like ReProvisionAgent_Click, but it runs on the UI thread without Task.Run, records the
        /// agent on the Home main window, and switches the status control to its reprovisioning
        /// panel.
        /// </summary>
        private async void ReProvisionAgentHome_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                string agentName;

                string port;

                SPFarmType spFarmType;

                AgentViewModel provisionAgent = null;

                ProvisionManager provisionManger = new ProvisionManager();

                await this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    provisionAgent = AgentDataGrid.SelectedItem as AgentViewModel;
                }));

                Home home = Application.Current.MainWindow as Home;

                // ReprovisionAgent is assigned only while it is still null, so an agent recorded
                // earlier is kept; the value stored may be null because this runs before the
                // selection is tested.
                if (home.ReprovisionAgent == null)
                {
                    home.ReprovisionAgent = provisionAgent;
                }

                if (provisionAgent != null)
                {
                    agentName = provisionAgent.AgentName;

                    port = provisionAgent.Port;

                    spFarmType = GetFarmType(provisionAgent.FarmType);

                    provisionManger.ReProvisionMessage(agentName, port, spFarmType);

                    // After the message is sent, the reprovisioning panel replaces the agent
                    // details panel.
                    ParentPage.agentStatusControl.reprovisioningPanel.Visibility = Visibility.Visible;
                    ParentPage.agentStatusControl.agentDetailsPanel.Visibility = Visibility.Collapsed;
                }
                else
                {
                    MessageBox.Show("please select an agent to reprovision");
                }
            }
            catch (Exception ex)
            {

                // The log entry uses the label ReProvisionAgent_Click, the same one the
                // worker-thread handler uses.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectAgent", "ReProvisionAgent_Click", ex.Message);
            }
        }

        /// <summary>
        /// Takes the agent from the clicked row's content, makes it the grid selection, checks
        /// whether it is available off the UI thread, and reports the result in a modal
        /// ReportMessageBox owned by ownerWindow.
        /// </summary>
        private async void CopyUrl_Click(object sender, RoutedEventArgs e)
        {
            // The sender is expected to be a ContentPresenter whose Content is the row's
            // AgentViewModel.
            var item = sender as ContentPresenter;

            AgentViewModel provisionAgent = null;

            await this.Dispatcher.BeginInvoke((Action)(() => 
            { 
                provisionAgent = item.Content as AgentViewModel;
            }));

            //set the currently selected item in the view
            
            await this.Dispatcher.BeginInvoke((Action)(() => AgentDataGrid.SelectedItem = provisionAgent));

            await Task.Run(async () =>
            {
                if (provisionAgent != null)
                {
                    string agentName = provisionAgent.AgentName;

                    string port = provisionAgent.Port;

                    Binding selfBinding = new Binding();

                    // The proxy is built from name and port exactly as in PingAgent_Click.
                    bool isOpen = selfBinding.CreateProxy(agentName, port).IsAgentAvailable();

                    if (isOpen)
                    {
                        // The dialog is a WPF window, so it is created on the dispatcher;
                        // ShowDialog blocks until it is closed, and awaiting the operation keeps
                        // the task waiting until then.
                        await this.Dispatcher.BeginInvoke((Action)(() =>
                        {
                            ReportMessageBox control = new ReportMessageBox();

                            control.txtMessageBar.Text = "Dockit SharePoint Manager Service is available in the remote SharePoint Server '" + agentName + "'";

                            // In the success case only the success marker is visible; the failure
                            // branch below reverses both visibilities.
                            control.failureMessage.Visibility = Visibility.Collapsed;

                            control.successMessage.Visibility = Visibility.Visible;

                            control.Owner = (Window)this.ownerWindow;

                            control.Activate();

                            control.ShowDialog();
                        }));
                    }
                    else
                    {
                        await this.Dispatcher.BeginInvoke((Action)(() =>
                        {
                            ReportMessageBox control = new ReportMessageBox();

                            control.txtMessageBar.Text = "Dockit SharePoint Manager Service is unavailable in the remote SharePoint Server '" + provisionAgent.AgentName + "'";

                            control.failureMessage.Visibility = Visibility.Visible;

                            control.successMessage.Visibility = Visibility.Collapsed;

                            control.Owner = (Window)this.ownerWindow;

                            control.Activate();

                            control.ShowDialog();
                        }));
                    }
                }
                else
                {
                    await this.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        ReportMessageBox control = new ReportMessageBox();

                        // This branch sets neither marker's visibility, so they stay as the
                        // control sets them.
                        control.txtMessageBar.Text = "Please select an agent to ping.";

                        control.Owner = (Window)this.ownerWindow;

                        control.Activate();

                        control.ShowDialog();
                    }));
                }
            });
        }

        /// <summary>
        /// Deletes the farm that holds the agent with a matching name and port, together with its
        /// web applications, site collections and agents; when isLoadNeeded is true it then reloads
        /// the agent list and favorite web applications and updates globalRefresh. Errors are
        /// logged inside the task.
        /// </summary>
        private async Task RemoveAgent(AgentViewModel provisionAgent, bool isLoadNeeded)
        {
            await Task.Run(async () =>
            {
                try
                {
                    if (provisionAgent != null)
                    {
                        using (SharePointContext ctx = new SharePointContext(new DBConnectionString().GetConnectionString()))
                        {
                            // Finds the first farm that holds an agent whose server name and
                            // port both match; when none matches, FirstOrDefault returns null
                            // and nothing is deleted.
                            ProvisionFarm mainForm = ctx.ProvisionFarms.Where(f => f.ProvisionAgents.Any(m => m.ServerName == provisionAgent.AgentName && m.Port == provisionAgent.Port)).FirstOrDefault();

                            if (mainForm != null)
                            {
                                // Keeps only web applications whose Farm is this farm object.
                                IEnumerable<ProvisionWebApplication> item = mainForm.ProvisionWebApplications.Where(m => m.Farm == mainForm);

                                // Deletion goes child to parent: site collections and web
                                // applications are saved first, then agents, then the farm, so no
                                // row is removed while rows that belong to it remain.
                                foreach (ProvisionWebApplication d in item)
                                {
                                    ctx.ProvisionSiteCollections.RemoveRange(d.ProvisionSiteCollections);
                                }
                                ctx.ProvisionWebApplications.RemoveRange(item);
                                ctx.SaveChanges();

                                // Every agent in the farm is removed, not only the matched one: a
                                // farm with two agents loses both when either is unregistered.
                                List<ProvisionAgent> p = mainForm.ProvisionAgents;

                                ctx.ProvisionAgents.RemoveRange(p);
                                ctx.SaveChanges();

                                ctx.ProvisionFarms.Remove(mainForm);
                                ctx.SaveChanges();
                            }

                            if (isLoadNeeded)
                            {
                                // The agent list is reloaded before the favorite web applications
                                // are loaded for the item now selected.
                                LoadConnectedAgents(false, true);

                                //load the web applications for the newly selected item
                                await FavoriteWebApplicationLoad();

                                await this.Dispatcher.BeginInvoke((Action)(() =>
                                {
                                    // globalRefresh is shown when allWebApplications has at least
                                    // one entry and hidden when it is empty; a null list leaves
                                    // its visibility unchanged.
                                    if (this.allWebApplications != null)
                                    {
                                        if (this.allWebApplications.Count > 0)
                                        {
                                            this.globalRefresh.Visibility = Visibility.Visible;
                                        }
                                        else
                                        {
                                            this.globalRefresh.Visibility = Visibility.Collapsed;
                                        }
                                    }
                                }));                           
                            }
                        }
                    }
                    else
                    {
                        // Shown from the worker thread, since this runs inside Task.Run.
                        MessageBox.Show("please select an agent to unregister");
                    }
                }
                catch (Exception ex)
                {
                    // The log entry uses the label removeAgent_Click rather than RemoveAgent.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("selectAgent", "removeAgent_Click", ex.Message);
                }
            });
        }    
    }
}
