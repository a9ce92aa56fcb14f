/*
 * Reads favourite web applications and favourite agents from the SharePointContext database into
 * the page's lists, queues their binding on the UI thread through the Dispatcher, and removes a
 * selected agent together with its farm data. Both loaders follow the same steps: get a connection
 * string, stop quietly when it is empty, confirm SQL credentials, create the database when it is
 * missing, map rows into view models, reverse the list and call a bind method.
 * CheckPasswordForSqlWithSettings runs on a worker thread and, when a SQL-auth username has no
 * stored password, opens the settings dialog on the UI thread. Exceptions are caught and only
 * their message is logged.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Communication;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Dialogs;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for SelectAgent.xaml
    /// </summary>
    public partial class SelectAgent : Page
    {
        #region Public Methods

        /// <summary>
        /// Load the favorite web application from database
        /// </summary>
        public async Task FavoriteWebApplicationLoad()
        {
            try
            {
                // The list is replaced on every call, so a skipped load leaves it empty rather
                // than holding the previous results.
                applicationArrayList = new List<WebApplicationModel>();
                DBConnectionString objconnectionstring = new DBConnectionString();
                string connectionString = objconnectionstring.GetConnectionString();
                // An empty connection string ends the load without binding, so the page keeps
                // whatever it bound before.
                if (connectionString != String.Empty)
                {
                    // Rows are read only when CheckPasswordForSql returns true.
                    if (CheckPasswordForSql())
                    {
                        using (SharePointContext context = new SharePointContext(connectionString))
                        {
                            //check wheather the database already exist, otherwise create a new one
                            if (!Database.Exists(connectionString))
                            {
                                // Reached only when Database.Exists reports no database for this
                                // connection string, so an existing database is never recreated
                                // here.
                                context.Database.CreateIfNotExists();
                            }
                            DbSet<ProvisionWebApplication> t = context.ProvisionWebApplications;
                            // Only rows flagged IsFavorite are read, and AsNoTracking keeps the
                            // context from tracking them, since they are only copied into view
                            // models.
                            IEnumerable<ProvisionWebApplication> provisionWebApplications = t.Where(m => m.IsFavorite == true).AsNoTracking().AsEnumerable<ProvisionWebApplication>();
                            foreach (ProvisionWebApplication item in provisionWebApplications)
                            {
                                if (item != null)
                                {
                                    // Each favourite row becomes a WebApplicationModel, with the
                                    // row's UniqueId carried across as WebApplicationUniqueId.
                                    WebApplicationModel ctx = new WebApplicationModel();
                                    ctx.Title = item.Title;
                                    ctx.MaximumUploadFileSize = item.MaximumUploadFileSize;
                                    ctx.TotalSiteCollectionCount = item.TotalSiteCollectionCount;
                                    ctx.Quota = item.Quota;
                                    ctx.TotalContentDBCount = item.TotalContentDBCount;
                                    ctx.WebApplicationUniqueId = item.UniqueId;
                                    applicationArrayList.Add(ctx);
                                }
                            }
                            // Reversing puts the last row the query yielded at the top; rows
                            // yielded as A, B, C are bound as C, B, A.
                            applicationArrayList.Reverse();
                            // Binding touches UI controls, so it is queued on the Dispatcher and
                            // awaited until the bind has run.
                            await Dispatcher.BeginInvoke(new Action(BindFavoriteWebApplications));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // If a row fails part way through, the list keeps the items added so far and the
                // bind step is skipped.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "FavoriteWebApplicationLoad", ex.Message);
            }
        }

        #endregion Public Methods

        #region Private Methods


        /// <summary>
        /// Works out whether loading may continue. Windows authentication passes at once. SQL
        /// authentication passes when a password is stored for the configured username. Otherwise
        /// the SQL settings dialog is shown, and only a dialog closed with a true result passes. An
        /// empty username, a settings window that is already open, or any exception leaves the
        /// result false.
        /// </summary>
        async Task<bool> CheckPasswordForSqlWithSettings()
        {
            var canContinue = false;
            await Task.Run(async () =>
            {
                try
                {
                    // The static file path is set before CreateInstance runs, so the settings are
                    // read from the task manager's config folder.
                    ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
                    ConfigurationSettings objSettings = ConfigurationSettings.CreateInstance(false);
                    if (objSettings != null)
                    {
                        if (objSettings.SourceSQL.AuthenticationMode != "Windows Authentication")
                        {
                            if (objSettings.SourceSQL.Username != "")
                            {
                                var tmp = ProfileManagerBase.GetSqlPassword(objSettings.SourceSQL.Username);
                                // An empty stored password means the user must enter one before
                                // the database is used.
                                if (tmp == "")
                                {
                                    // The dialog is a window and must be created on the UI thread.
                                    // The worker awaits the dispatcher operation, which finishes
                                    // only after ShowDialog returns, so canContinue is set before
                                    // the method reads it.
                                    await Dispatcher.BeginInvoke(new Action(() =>
                                    {
                                        Home home = (System.Windows.Application.Current.MainWindow as Home);
                                        // When Home already holds a settings window, no second one
                                        // opens and the result stays false.
                                        if (home.WndSettings == null)
                                        {
                                            home.WndSettings = new SQLSettings(true, this);
                                            home.WndSettings.fromSettings = true;
                                            home.WndSettings.Owner = homeWindow;
                                            home.WndSettings.Activate();
                                            // ShowDialog returns a nullable bool, and Value is
                                            // true only when the dialog closed with a true result.
                                            if (home.WndSettings.ShowDialog().Value)
                                            {
                                                canContinue = true;
                                            }
                                        }
                                    }));
                                }
                                else
                                {
                                    canContinue = true;
                                }
                            }
                        }
                        else
                        {
                            canContinue = true;
                        }
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "CheckPasswordForSql", ex.Message);
                }
            });
            // Read after the Task.Run await, so every branch, including the dialog, has finished.
            return canContinue;
        }

        /// <summary>
        /// Loads the favourite agents from the database
        /// </summary>
        public async Task Load()
        {
            try
            {
                agentList = new List<ContextInfo>();
                var portNo = TaskManagerBase.ConfigFolderPath;
                AgentSettings objSettings = AgentSettings.CreateInstance(false);
                DBConnectionString objconnectionstring = new DBConnectionString();
                string connectionString = objconnectionstring.GetConnectionString();
                if (connectionString != String.Empty)
                {
                    // Uses the settings-aware credential check, which may prompt the user, before
                    // any context is opened.
                    var canLoad = await CheckPasswordForSqlWithSettingsLoad();
                    if (canLoad)
                    {
                        using (SharePointContext context = new SharePointContext(connectionString))
                        {
                            //check wheather the  database already exists,otherwise create a new one
                            if (!Database.Exists(connectionString))
                            {
                                context.Database.CreateIfNotExists();
                            }
                            //read each favourite agent
                            foreach (var item in context.Favourites)
                            {
                                Favourites ctx = item;
                                // Stays empty unless AgentSettings holds an entry whose AgentName
                                // equals this favourite's.
                                var color = "";
                                if (objSettings != null)
                                {
                                    //fetch the agent settings matching the agent name
                                    var x = objSettings.contextList.Where(m => m.AgentName == ctx.AgentName).FirstOrDefault();
                                    if (x != null)
                                    {
                                        //use the color from the agent settings
                                        color = x.Color;
                                    }
                                }
                                ContextInfo info = new ContextInfo();
                                info.webUrl = ctx.Url;
                                info.webTitle = ctx.WebTitle;
                                info.userName = ctx.userName;
                                info.authentication = ctx.AuthenticationMode;
                                info.agentName = ctx.AgentName;
                                info.portNumber = ctx.PortNo;
                                // Every favourite agent gets the same star image.
                                info.image = "/Images/star.png";
                                info.WebApplicationUniqueId = ctx.WebApplicationGuid;
                                // A colour from AgentSettings overrides the stored one. With a
                                // favourite for agent "A" stored as "Blue" and settings giving "A"
                                // the colour "Red", the item shows "Red"; with no matching
                                // settings entry it shows "Blue".
                                if (color != "")
                                {
                                    info.Color = color;
                                }
                                else
                                {
                                    info.Color = ctx.Color;
                                }

                                // Visibility is kept as the enum's name, so quick-launch
                                // favourites hold "Visible" and all others hold "Collapsed".
                                if (ctx.IsQuickLaunch)
                                {
                                    info.Visibility = Visibility.Visible.ToString();
                                }
                                else
                                {
                                    info.Visibility = Visibility.Collapsed.ToString();
                                }
                                agentList.Add(info);
                            }
                            // As with web applications, the order is reversed before BindAgents is
                            // queued on the UI thread.
                            agentList.Reverse();
                            await Dispatcher.BeginInvoke(new Action(BindAgents));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the message is logged, and the agent list keeps whatever was added before
                // the failure.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectAgent", "Load()", ex.Message);
            }
        }

        /// <summary>
        /// Callback use to remove the selected agent
        /// </summary>
        public async Task removeAgentClick()
        {
            try
            {
                AgentViewModel provisionAgent = null;
                // The selection is read and the busy indicator hidden on the UI thread, because
                // the list control belongs to it. Awaiting the call ensures provisionAgent is set
                // before the null check.
                await Dispatcher.BeginInvoke(new Action(() =>
                {
                    provisionAgent = agentsList.SelectedItem as AgentViewModel;
                    BSYAgents.Visibility = Visibility.Hidden;
                }));
                if (provisionAgent != null)
                {
                    //fetch the data from table
                    DBConnectionString objconnectionstring = new DBConnectionString();
                    string connectionString = objconnectionstring.GetConnectionString();
                    using (SharePointContext context = new SharePointContext(connectionString))
                    {
                        try
                        {
                            Binding server = new Binding();
                            // The farm owning an agent with this name and port is looked up; when
                            // none matches, FirstOrDefault returns null and the next line throws,
                            // which the inner catch only logs.
                            var mainForm = context.ProvisionFarms.Where(f => f.ProvisionAgents.Any(m => m.ServerName == provisionAgent.AgentName && m.Port == provisionAgent.Port)).FirstOrDefault();
                            // Only web applications attached to the farm found above are collected
                            // for deletion.
                            var webAppList = mainForm.ProvisionWebApplications.Where(m => m.Farm == mainForm);
                            foreach (var i in webAppList)
                            {
                                //then removes the sitecollection within those webapplication
                                context.ProvisionSiteCollections.RemoveRange(i.ProvisionSiteCollections);
                            }
                            //removes the webapplication
                            context.ProvisionWebApplications.RemoveRange(webAppList);
                            // Site collections and web applications are removed and saved first,
                            // then agents, then the farm, each group in its own save, so child
                            // rows are gone before the rows they belong to are deleted.
                            context.SaveChanges();
                            var provisionAgents = mainForm.ProvisionAgents;
                            //lastly remove the provision agent
                            context.ProvisionAgents.RemoveRange(provisionAgents);
                            context.SaveChanges();
                            context.ProvisionFarms.Remove(mainForm);
                            context.SaveChanges();
                            // The agent list reloads only after all three saves succeed. A failure
                            // part way through leaves the earlier saves committed.
                            LoadConnectedAgents(false, false);
                        }
                        catch (Exception exception)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("selectAgent", "removeAgent_Click", exception.Message);
                        }
                    }
                }
                else
                {
                    // With nothing selected, the user is asked to pick an agent and nothing is
                    // deleted.
                    MessageBox.Show("please select an agent to unregister");
                }
            }
            catch (Exception ex)
            {
                // Catches failures outside the database block, such as in the dispatcher call or
                // while getting the connection string.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectAgent", "removeAgent_Click", ex.Message);
            }
        }

        #endregion Private Methods
    }
}
