/*
 * Lists the registered provisioning agents from the database, probes each one over its broadcast
 * service, and offers register, unregister, ping and reprovision actions on the selected row.
 * Loading and removal run on thread-pool tasks and reach back to the UI through the Dispatcher,
 * with a loading overlay swapped in around the work. When the task runner's event source raises
 * AgentLoad, the list is reloaded and the control is placed in the main window as a "View Agents"
 * tab, or the snapshot tab's agent selector is refreshed instead. The parameterless constructor
 * loads at once, while the other waits for Loaded.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity.Infrastructure;
using System.Linq;
using System.Security.Cryptography;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using Pelvera.Windows.Application;
using Pelvera.Windows.Application.Logging;
using System.Data;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Communication;
using Pelvera.SPInsight.Core.ProcessManagement;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.Threading.Tasks;
using Pelvera.SPInsight.Utilities;
namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for AgentConnect.xaml
    /// </summary>
    public partial class AgentConnect : UserControl
    {
        /// <summary>
        /// Set only by the constructor that takes the main window, so it stays null when the
        /// parameterless constructor is used.
        /// </summary>
        public MainWindow _mainWindow;
        /// <summary>
        /// Each instance creates its own task runner, and that runner's event source is the one
        /// whose AgentLoad event this control handles.
        /// </summary>
        private ITaskRunner taskRunner;
        private TaskRunnerStatusUpdateEventSource _eventSource;
        /// <summary>
        /// The main window seen through IActions, assigned only by the second constructor.
        /// </summary>
        private IActions actions;
        /// <summary>The grid of registered agents (agentList), as the main window names it.</summary>
        internal System.Windows.Controls.ListView connectedAgentsGrid { get { return agentList; } }
        /// <summary>
        /// Starts the background load straight away, before the control is in any window, and
        /// leaves _mainWindow null.
        /// </summary>
        public AgentConnect()
        {
            InitializeComponent();
            taskRunner = new Core.ProcessManagement.TaskRunnerCore();
            _eventSource = taskRunner.TaskRunnerEventSource;
            _eventSource.AgentLoad += new AgentLoadEventHandler(_eventSource_AgentLoad);
            LoadConnectedAgents();
        }
        /// <summary>
        /// Defers the first load to the Loaded event, so the grid and overlay are part of a live
        /// window when the Dispatcher calls arrive.
        /// </summary>
        public AgentConnect(MainWindow mainWindow)
        {
            InitializeComponent();
            _mainWindow = mainWindow;
            actions = mainWindow;
            taskRunner = new Core.ProcessManagement.TaskRunnerCore();
            _eventSource = taskRunner.TaskRunnerEventSource;
            _eventSource.AgentLoad += new AgentLoadEventHandler(_eventSource_AgentLoad);
            this.Loaded += AgentConnect_Loaded;
        }
        void AgentConnect_Loaded(object sender, RoutedEventArgs e)
        {
            LoadConnectedAgents();
            // Loaded fires again whenever WPF re-attaches the control, for example on tab
            // switches, so unsubscribing keeps the automatic load to the first time only.
            this.Loaded -= AgentConnect_Loaded;
        }
        /// <summary>
        /// LoadConnectedAgents returns as soon as its task is queued, so the tab setup below is
        /// queued independently of the list being filled. Exceptions inside that task are handled
        /// there and never reach this catch.
        /// </summary>
        public async void _eventSource_AgentLoad(object sender, AgentLoadEventArgs e)
        {
            try
            {
                
                LoadConnectedAgents();

                await this.Dispatcher.BeginInvoke((Action)this.LoadConnectPage);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentConnect", "_eventSource_AgentLoad", ex.Message);
            }
        }
        /// <summary>
        /// Fire-and-forget: builds one view-model row per ProvisionAgent row, probing the agents
        /// one after another. Each probe failure marks that row "Not Connected", logs it and still
        /// adds it. The finished list then replaces the grid's source on the UI thread.
        /// </summary>
        public void LoadConnectedAgents()
        {
            System.Threading.Tasks.Task.Run(async () =>
            {
                try
                {
                    // Awaiting the DispatcherOperation makes the overlay appear before the
                    // database work begins.
                    await this.Dispatcher.BeginInvoke((Action)this.ShowLoading);
                    DBConnectionString dBConnectionString = new DBConnectionString();
                    string connectionString = dBConnectionString.GetConnectionString();
                    using (SharePointContext dbContext = new SharePointContext(connectionString))
                    {


                        System.Data.Entity.DbSet<ProvisionAgent> m_Agents = dbContext.ProvisionAgents;
                        List<ProvisionAgentViewModel> provisionAgents = new List<ProvisionAgentViewModel>();
                        // Enumerating the DbSet runs the query. Because probes run in sequence,
                        // the total time is the sum of all the agents' probe times.
                        foreach (ProvisionAgent item in m_Agents)
                        {
                            ProvisionAgentViewModel agell = new ProvisionAgentViewModel();
                            agell.ServerName = item.ServerName;
                            agell.Port = item.Port;
                            string serverName = item.ServerName;

                            string port = item.Port;

                            Binding binder = new Binding();
                            try
                            {

                                 // A fresh proxy is made for each agent from that row's server
                                 // name and port.
                                 IBroadcastService client = binder.CreateProxy(serverName, port);
                         
#pragma warning disable 1634,1691

                            // The cast disposes the proxy only if it implements IDisposable. A
                            // using statement on a null reference is allowed and does nothing.
                            using (client as IDisposable)
#pragma warning restore 1634,1691
                            {
                                bool reply = client.IsAgentAvailable();
                                if (reply)
                                {
                                    agell.status = "Connected";
                                    Dictionary<string, string> agentDetails = client.GetAgentDetails();
                                    // The three keys are read with the indexer, so a missing key
                                    // throws KeyNotFoundException. Example: a reply holding only
                                    // "Farm Id" sets status to "Connected", then throws on
                                    // "Central Admin Url", and the catch overwrites the status
                                    // with "Not Connected".
                                    if (agentDetails.Count > 0)
                                    {
                                        agell.CentralAdminUrl = agentDetails["Central Admin Url"];

                                        agell.farmId = agentDetails["Farm Id"];

                                        agell.SharePointVersion = agentDetails["SharePoint Version"];

                                    }
                                }
                                else
                                {
                                    agell.status = "Not Connected";
                                }

                            }
                            // Added at the end of the try, and the catch adds the row instead, so
                            // each agent appears once whichever path is taken.
                            provisionAgents.Add(agell);
                            }
                            catch(Exception ex)
                            {
                                agell.status = "Not Connected";
                                provisionAgents.Add(agell);
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentConnect", "LoadConnectedAgent", new object[]{"Error Message",ex.Message,ex.StackTrace,ex.TargetSite.Name });
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentConnect", "LoadConnectedAgent", string.Format("Unable to connect to the agent {0} belonging to {1}", item.AgentId, item.ServerName), ex.Message);
                            }
                        }

                        // agentList belongs to the UI thread, so the new source is assigned
                        // through the Dispatcher. Refresh redraws rows whose contents changed in
                        // place.
                        await this.Dispatcher.BeginInvoke((Action)(() =>
                        {
                            this.agentList.ItemsSource = provisionAgents;
                            this.agentList.Items.Refresh();
                        }));

                        await this.Dispatcher.BeginInvoke((Action)this.HideLoading);
                    }

                }
                catch (Exception)
                {
                    // Covers failures outside the per-agent probe, such as getting the connection
                    // string, opening the context or reading the agent table.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentConnect", "LoadConnectedAgent", "Unable to connect to the agent");
                }
            });
        }

        /// <summary>
        /// Opens the registration dialog modally. If the hosting window is not a MainWindow, the
        /// cast yields null and the dialog receives null.
        /// </summary>
        private void provisionAgent_Click(object sender, RoutedEventArgs e)
        {
            Window parentWindow = Window.GetWindow(this);
            MainWindow mainWindow = parentWindow as MainWindow;
            RegisterAgent registerAgent = new RegisterAgent(mainWindow);
            registerAgent.ShowDialog();
        }
        /// <summary>
        /// Runs on a thread-pool task. It deletes the whole farm that owns the selected agent,
        /// including every agent and web application of that farm, and then reloads the list.
        /// </summary>
        private void removeAgent_Click(object sender, RoutedEventArgs e)
        {
            this.Cursor = Cursors.Wait;
            System.Threading.Tasks.Task.Run(async () =>
            {
                    try
                    {
                    ProvisionAgentViewModel provisionAgent = null;

                    // The selection belongs to the UI thread, so it is read through the Dispatcher
                    // before the background work uses it.
                    await this.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        provisionAgent = agentList.SelectedItem as ProvisionAgentViewModel;

                    }));
                    
                    if (provisionAgent != null)
                        {
                            DBConnectionString dBConnectionString = new DBConnectionString();
                            string connectionString = dBConnectionString.GetConnectionString();


                            using (SharePointContext dbContext = new SharePointContext(connectionString))
                            {
                                Binding binder = new Binding();


                                // Web applications, then agents, then the farm are removed, each
                                // with its own SaveChanges. This way the child rows are gone
                                // before their parent farm row is deleted. The farm is the first
                                // one holding an agent whose server name and port match the
                                // selected row.
                                var result = dbContext.ProvisionFarms.Where(f => f.ProvisionAgents.Any(m => m.ServerName == provisionAgent.ServerName && m.Port == provisionAgent.Port)).FirstOrDefault();

                                // If no farm matches, result is null here. The exception from
                                // this line lands in the catch below and is only logged.
                                var pwAppsToRemove = result.ProvisionWebApplications;
                                dbContext.ProvisionWebApplications.RemoveRange(pwAppsToRemove);
                                dbContext.SaveChanges();

                                var pAgentsToRemove = result.ProvisionAgents;
                                dbContext.ProvisionAgents.RemoveRange(pAgentsToRemove);
                                dbContext.SaveChanges();

                                dbContext.ProvisionFarms.Remove(result);
                                dbContext.SaveChanges();
                               
                                // Called while the context is still open. It starts its own task
                                // and its own context, so it does not depend on this one.
                                LoadConnectedAgents();
                            }
                        }
                        else MessageBox.Show("please select an agent to unregister");


                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentConnect", "removeAgent_Click", ex.Message);
                    }
            });
          
            // Task.Run is not awaited, so this runs as soon as the removal task is queued.
            this.Cursor = Cursors.Arrow;
        }
        /// <summary>
        /// Runs on the UI thread. The availability call is synchronous and blocks the UI until the
        /// agent answers or the call fails.
        /// </summary>
        private async void pingAgent_Click(object sender, RoutedEventArgs e)
        {
            this.Cursor = Cursors.Wait;
            await this.Dispatcher.BeginInvoke((Action)this.ShowLoading);
            string serverName, port;
            ProvisionAgentViewModel provisionAgent = null;

            try
            {
                await this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    provisionAgent = agentList.SelectedItem as ProvisionAgentViewModel;

                }));
           

            if (provisionAgent != null)
            {
                serverName = provisionAgent.ServerName;
                port = provisionAgent.Port;
                Binding binder = new Binding();
                // A new proxy is created for the ping, and no Dispose is called on it here.
                bool reply = binder.CreateProxy(serverName, port).IsAgentAvailable();

                if (reply)
                {
                    provisionAgent.status = "Connected";
                }
                else
                {
                    provisionAgent.status = "Not Connected";
                   
                }
                await this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    // Re-assigns the same item as the selection once its status has been changed.
                    this.agentList.SelectedItem = provisionAgent;
                }));
                MessageBox.Show("Agent established");
            }
            else
            {
                MessageBox.Show("please select an agent to ping");
            }

       
            }
            catch(Exception)
            {
            }
            this.Cursor = Cursors.Arrow;
            await this.Dispatcher.BeginInvoke((Action)this.HideLoading);
        }
        /// <summary>
        /// Sends a reprovision message to the selected agent's server and port, then reloads the
        /// list. Exceptions are swallowed without logging.
        /// </summary>
        private async void reInit_Click(object sender, RoutedEventArgs e)
        {
            this.Cursor = Cursors.Wait;
            try
            {
                string serverName, port;
                ProvisionAgentViewModel provisionAgent = null;


                await this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    provisionAgent = agentList.SelectedItem as ProvisionAgentViewModel;

                }));




                ProvisionManager provisionManager = new ProvisionManager();


                if (provisionAgent != null)
                {
                    serverName = provisionAgent.ServerName;
                    port = provisionAgent.Port;
                    // SharePoint2013 is passed for every agent, whatever version the agent
                    // reported.
                    SPFarmType spFarmType = Core.Models.DataModels.SPFarmType.SharePoint2013;
                    provisionManager.ReProvisionMessage(serverName, port, spFarmType);
                    LoadConnectedAgents();
                }
                else
                {
                    MessageBox.Show("please select an agent to reprovision");
                }

            }
            catch (Exception)
            {
               
            }
            this.Cursor = Cursors.Arrow;
        }


        /// <summary>
        /// Manual refresh, using the same fire-and-forget load as the other entry points.
        /// </summary>
        private async void Button_Click_1(object sender, RoutedEventArgs e)
        {
            LoadConnectedAgents();
        }

        private void agentList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }
        /// <summary>
        /// Builds a "View Agents" tab header with a close button, using this control as the content
        /// and ActionType.ConnectAgent as the tag. It then finds the first tab tagged TakeSnapShot.
        /// If that tab is the selected one, its agent selector is reloaded and no tab is added.
        /// Otherwise any existing ConnectAgent tab is replaced, or a new one is appended. Example:
        /// with tabs [Home, Snapshot] and Home selected, no ConnectAgent tab exists, so the new tab
        /// is added third.
        /// </summary>
        void LoadConnectPage()
        {
            
                                
            this.pnlAgentConnect.Visibility = Visibility.Visible;
            this.grdLoading.Visibility = Visibility.Collapsed;
            MainWindow mainWindow = (MainWindow)Application.Current.MainWindow;
            
            DockPanel pnlTabStackContent = null;
            TextBlock connectAgent = null;
            CloseButton btnClose = null;
            pnlTabStackContent = new DockPanel();
            pnlTabStackContent.VerticalAlignment = VerticalAlignment.Center;
            pnlTabStackContent.HorizontalAlignment = HorizontalAlignment.Stretch;
            connectAgent = new TextBlock();
            connectAgent.VerticalAlignment = VerticalAlignment.Bottom;
            btnClose = new CloseButton(mainWindow);

            btnClose.HorizontalAlignment = HorizontalAlignment.Right;
            connectAgent.Text = "View Agents     ";
            connectAgent.Tag = ActionType.ConnectAgent;
            pnlTabStackContent.Children.Add(connectAgent);
            pnlTabStackContent.Children.Add(btnClose);
           
              
            TabItem tbiTabHeader = new TabItem();            
            tbiTabHeader.Content = this;
            tbiTabHeader.Tag = ActionType.ConnectAgent;
            tbiTabHeader.Header = pnlTabStackContent;
            tbiTabHeader.Visibility = Visibility.Visible;
            tbiTabHeader.IsSelected = true;
            tbiTabHeader.Name = "ConnectAgent";
            bool ifPresent = false;
            TabItem connectToWhichAgent = null;
            TabItem snapshotTab = null;
            bool ifsnapshotTab = false;
            foreach (TabItem item in mainWindow.m_TabControl.Items)            
            {
                if (item.Tag != null)
                {
                    if ((ActionType)item.Tag == ActionType.TakeSnapShot)
                    {
                        ifsnapshotTab = true;
                        snapshotTab = item;
                        break;
                    }
                    else
                    {
                        ifsnapshotTab = false;
                    }
                }
            }
            // With no snapshot tab, snapshotTab is null. If no tab is selected either, this branch
            // is taken, but the inner check fails and nothing is added.
            if (mainWindow.m_TabControl.SelectedItem == snapshotTab)
            {
                if (ifsnapshotTab && snapshotTab != null)
                {
                    snapshotTab.IsSelected = true;
                    TakeSnapShot takesnapShot = snapshotTab.Content as TakeSnapShot;
                    if (takesnapShot != null)
                    {
                        SelectAgent sa = takesnapShot._agentsSelector;
                        sa.LoadConnectedAgents(false, false);
                        return;
                    }
                   
                }
            }
            else
            {
            foreach (TabItem item in mainWindow.m_TabControl.Items)
            {
                if (item.Tag != null)
                {
                    if ((ActionType)item.Tag == (ActionType)tbiTabHeader.Tag)
                    {
                        ifPresent = true;
                        connectToWhichAgent = item;
                        break;
                    }
                    else
                    {
                        ifPresent = false;
                    }
                }
            }
            // The old tab is removed and the new one appended, so the View Agents tab moves to the
            // end of the tab strip.
            if (ifPresent)
            {
                mainWindow.m_TabControl.Items.Remove(connectToWhichAgent);
                mainWindow.m_TabControl.Items.Add(tbiTabHeader);
                return;
            }
            mainWindow.m_TabControl.Items.Add(tbiTabHeader);
            }


        }
        /// <summary>
        /// Clears the overlay grid before inserting a new Loading element, so repeated calls still
        /// leave exactly one.
        /// </summary>
        void ShowLoading()
        {
            this.pnlAgentConnect.Visibility = Visibility.Collapsed;
            this.grdLoading.Visibility = Visibility.Visible;

            Loading loading = new Loading();
            grdLoading.Children.Clear();
            grdLoading.Children.Insert(0, loading);
        }
        /// <summary>
        /// Leaves the Loading element inside the hidden grid. The next ShowLoading call clears it.
        /// </summary>
        void HideLoading()
        {
            this.pnlAgentConnect.Visibility = Visibility.Visible;
            this.grdLoading.Visibility = Visibility.Collapsed;

        }
    }
}
