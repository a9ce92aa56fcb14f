/*
 * Lets the user pick another site collection from the same web application as the current task's
 * source site, then reconnect to it through a new ConnectAgent window. When the window loads, a
 * background task reads site collections from the local SharePointContext database into the view
 * model's SiteCollectionModel list while holding its syncLock. Ok_Click and the per-row
 * Button_Click run the same steps: build a ConnectAgent for the chosen URL, copy over the source
 * site's user name, web application id and matching agent, then fill the password box or focus it.
 * Both then close this dialog and start the connection. The owning contextPage, passed to the
 * constructor, supplies the current task for all of these steps.
 */
using System;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Pages;
using Pelvera.SPInsight.ViewModel;

namespace Pelvera.SPInsight.Dialogs
{
    /// <summary>
    /// Interaction logic for ChangeSiteCollection.xaml
    /// </summary>
    public partial class ChangeSiteCollection : Window
    {
        /// <summary>
        /// The page that opened this dialog. Loading and both connect handlers read its
        /// currentTask's SourceSite and SourceAgent.
        /// </summary>
        internal Pages.contextPage ownerPage;

        public ChangeSiteCollection(Pages.contextPage contextPage)
        {
            InitializeComponent();
            ownerPage = contextPage;
        }
        #region Handlers
        private void DockPanel_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove needs the left mouse button to be down, which this event guarantees, so the
            // window can be dragged by its dock panel.
            this.DragMove();
        }

        private void Path_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {

        }

        private void HelpButton_Click(object sender, RoutedEventArgs e)
        {
            // If the main window is not a Home, mwnd is null and the resulting exception is only
            // logged.
            try
            {
                Home mwnd = Application.Current.MainWindow as Home;
                string agentdetails = "Change Site Collection :";
                string helptext = "You can select a sharepoint site collection to change the dashboard & generate the Report.";
                mwnd.HelpDialog(agentdetails, helptext, HelpButton);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeSiteCollection", "HelpButton_Click()", ex.Message);
            }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // With no list selection, siteCollectionModel is null and the exception is caught and
            // logged. The dialog then stays open because Close is never reached.
            try
            {
                Home mwnd = Application.Current.MainWindow as Home; 
                ChangeSiteCollectionModel siteCollectionModel = SiteCollectionListView.SelectedItem as ChangeSiteCollectionModel;
                ConnectAgent conectAgentInstance = new ConnectAgent(null, siteCollectionModel.URL, ownerPage.currentTask.SourceSite.DomainUserName);
                conectAgentInstance.DomainUserName.Text = ownerPage.currentTask.SourceSite.DomainUserName;
                conectAgentInstance.URL.Text = siteCollectionModel.URL;
                // Starts as Guid.Empty. FirstOrDefault also yields Guid.Empty when no stored site
                // collection has the source site's URL, so that value reaches ConnectAgent
                // unchanged.
                Guid webApplicationID = Guid.Empty;
                DBConnectionString connectionAccess = new DBConnectionString();
                string connString = connectionAccess.GetConnectionString();
                using (SharePointContext sqlExpressContext = new SharePointContext(connString))
                {

                  // The web application id is looked up by the current task's source site URL, not
                  // by the selected URL. FirstOrDefault runs the query at once, before the context
                  // is disposed.
                  webApplicationID  = sqlExpressContext.ProvisionSiteCollections.Where(m => m.Url == ownerPage.currentTask.SourceSite.URL).Select(m => m.WebApplication.UniqueId).FirstOrDefault();
                }
                conectAgentInstance.WebApplicationUniqueID = webApplicationID;
                
                // With no agents loaded, Agent is left unset. Otherwise the agent must match both
                // the name and the port of the task's source agent, and FirstOrDefault gives null
                // when none matches.
                if (mwnd.HomeViewModel.AgentCollection.Count > 0)
                {
                    var selectedAgent = from m in mwnd.HomeViewModel.AgentCollection
                                        where m.AgentName == ownerPage.currentTask.SourceAgent.AgentName && m.Port == ownerPage.currentTask.SourceAgent.AgentPortNumber
                                        select m;
                    conectAgentInstance.Agent = selectedAgent.FirstOrDefault();
                }
                // A profile credential saved for this user name is checked before the signed-in
                // user. Both of those branches write the same placeholder text and tag, and only
                // the last case leaves the box empty and focused for typing.
                if (ProfileManagerBase.GetNetworkCredential(conectAgentInstance.DomainUserName.Text) != null)
                {
                    conectAgentInstance.Password.Password = "Stored Credential";
                    conectAgentInstance.Password.Tag = "STORED_PROFILE_PASSWORD";
                }
                else if (string.Equals(Environment.UserDomainName + "\\" + Environment.UserName, conectAgentInstance.DomainUserName.Text, StringComparison.InvariantCultureIgnoreCase)) 
                { 
                    // The signed-in Windows user connects with the process credentials, so no
                    // password is asked for.
                    conectAgentInstance.Password.Password = "Stored Credential";
                    conectAgentInstance.Password.Tag = "STORED_PROFILE_PASSWORD";
                }
                else
                {
                    conectAgentInstance.Password.Focus();
                }
                // The dialog is closed before the connection is started, so ConnectAgent_Click
                // runs after this window is gone.
                Close();
                conectAgentInstance.ConnectAgent_Click();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeSiteCollection", "Ok_Click", ex.Message);
            }
        }
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
        #endregion
        #region Events
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            LoadSiteCollectionDetails_Async();
        }

        private void LoadSiteCollectionDetails_Async()
        {
            // DataContext is read here on the UI thread, because WPF dependency properties cannot
            // be read from the pool thread that Task.Run uses.
            ChangeSiteCollectionViewModel mainViewModel = this.DataContext as ChangeSiteCollectionViewModel;
            Task.Run(() =>
            {
                // A missing or wrongly typed DataContext ends the task without loading or logging
                // anything.
                if (mainViewModel == null) return;

                // The lock is held for the whole load, so other code locking the same object waits
                // until every row is added.
                lock (mainViewModel.syncLock)
                {
                    try
                    {
                        DBConnectionString connectionAccess = new DBConnectionString();
                        string connString = connectionAccess.GetConnectionString();
                        using (SharePointContext sqlExpressContext = new SharePointContext(connString))
                        {
                            var siteCollections = from m in sqlExpressContext.ProvisionSiteCollections
                                                  where m.WebApplication.UniqueId == ownerPage.currentTask.SourceSite.WebApplicationUniqueId
                                                  select m;
                            // When no rows match the task's stored web application id (for example
                            // Guid.Empty), the id is looked up by the source site's URL, as the
                            // connect handlers do, and the query is rebuilt with it. Count() runs
                            // one query, and the foreach runs the query again.
                            if (siteCollections.Count() == 0)
                            {
                                Guid WebApplicationUniqueId = sqlExpressContext.ProvisionSiteCollections.Where(m => m.Url == ownerPage.currentTask.SourceSite.URL).Select(m => m.WebApplication.UniqueId).FirstOrDefault();
                                siteCollections = from m in sqlExpressContext.ProvisionSiteCollections
                                                  where m.WebApplication.UniqueId == WebApplicationUniqueId
                                                  select m;
                            }
                            foreach (var site in siteCollections)
                            {
                                // Each row has its own try block, so a failing row is logged and
                                // skipped while the rest are still added. The outer catch handles
                                // connection and query failures.
                                try
                                {
                                    ChangeSiteCollectionModel siteCollectionModel = new ChangeSiteCollectionModel();
                                    siteCollectionModel.Title = site.Title;
                                    siteCollectionModel.URL = site.Url;
                                    siteCollectionModel.SiteCollectionPrimaryAdmin = site.SiteCollectionPrimaryAdmin;

                                    mainViewModel.SiteCollectionModel.Add(siteCollectionModel);
                                }
                                catch (Exception ex)
                                {
                                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("changesitecollection", "LoadSiteCollectionDetails()", ex.Message);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Changesitecollction", "LoadSiteCollectionDetails()", ex.Message);
                    }
                }
            });
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The button sits inside a list row template. Its TemplatedParent is the row's
                // ContentPresenter, whose Content is that row's model, so the target URL does not
                // depend on the list selection.
                Button button = sender as Button;
                ContentPresenter item = button.TemplatedParent as ContentPresenter;
                ChangeSiteCollectionModel siteCollectionModel = item.Content as ChangeSiteCollectionModel;
                Home mwnd = Application.Current.MainWindow as Home;
                ConnectAgent conectAgentInstance = new ConnectAgent(null, siteCollectionModel.URL, ownerPage.currentTask.SourceSite.DomainUserName);
                conectAgentInstance.DomainUserName.Text = ownerPage.currentTask.SourceSite.DomainUserName;
                conectAgentInstance.URL.Text = siteCollectionModel.URL;
                // From here on, the steps repeat Ok_Click exactly, including the lookup by source
                // site URL and the credential placeholders.
                Guid webApplicationID = Guid.Empty;
                DBConnectionString connectionAccess = new DBConnectionString();
                string connString = connectionAccess.GetConnectionString();
                using (SharePointContext sqlExpressContext = new SharePointContext(connString))
                {
                    webApplicationID = sqlExpressContext.ProvisionSiteCollections.Where(m => m.Url == ownerPage.currentTask.SourceSite.URL).Select(m => m.WebApplication.UniqueId).FirstOrDefault();
                }
                conectAgentInstance.WebApplicationUniqueID = webApplicationID;

                if (mwnd.HomeViewModel.AgentCollection.Count > 0)
                {
                    var selectedAgent = from m in mwnd.HomeViewModel.AgentCollection
                                        where m.AgentName == ownerPage.currentTask.SourceAgent.AgentName && m.Port == ownerPage.currentTask.SourceAgent.AgentPortNumber
                                        select m;
                    conectAgentInstance.Agent = selectedAgent.FirstOrDefault();
                }
                if (ProfileManagerBase.GetNetworkCredential(conectAgentInstance.DomainUserName.Text) != null)
                {
                    conectAgentInstance.Password.Password = "Stored Credential";
                    conectAgentInstance.Password.Tag = "STORED_PROFILE_PASSWORD";
                }
                else if (string.Equals(Environment.UserDomainName + "\\" + Environment.UserName, conectAgentInstance.DomainUserName.Text, StringComparison.InvariantCultureIgnoreCase))
                {
                    conectAgentInstance.Password.Password = "Stored Credential";
                    conectAgentInstance.Password.Tag = "STORED_PROFILE_PASSWORD";
                }
                else
                {
                    conectAgentInstance.Password.Focus();
                }
                Close();
                conectAgentInstance.ConnectAgent_Click();
            }
            catch (Exception ex)
            { 
               ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeSiteCollection","Button_Click", ex.Message);
            }
        }
        #endregion
    }
}
