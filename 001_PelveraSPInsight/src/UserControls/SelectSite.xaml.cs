using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// The site step of the snapshot wizard, used by TakeSnapShot: the site collections registered for the farm
    /// of the agent picked in the agent step, as SiteModel items in lstSites. It reloads when
    /// another agent is picked.
    /// </summary>
    public partial class SelectSite : Page
    {
        internal SelectAgent agentSelector;

        public SelectSite(SelectAgent agentSelector)
        {
            InitializeComponent();
            this.agentSelector = agentSelector;
            agentSelector.agentsList.SelectionChanged += new SelectionChangedEventHandler(agentsList_SelectionChanged);
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            LoadSites();
        }

        private void agentsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            LoadSites();
        }

        /// <summary>
        /// Lists the site collections of the picked agent's farm, by URL.
        /// </summary>
        private void LoadSites()
        {
            try
            {
                List<SiteModel> sites = new List<SiteModel>();
                AgentViewModel agent = agentSelector.agentsList.SelectedItem as AgentViewModel;
                if (agent != null)
                {
                    int farmId = agent.Tag;
                    using (SharePointContext context = new SharePointContext(new DBConnectionString().GetConnectionString()))
                    {
                        foreach (ProvisionSiteCollection siteCollection in context.ProvisionSiteCollections.AsNoTracking().Where(m => m.WebApplication.Farm.Id == farmId).OrderBy(m => m.Url))
                        {
                            sites.Add(new SiteModel { Title = siteCollection.Title, URL = siteCollection.Url, Image = "/DockitSPMgr;component/Images/SharePointFoundation16.png" });
                        }
                    }
                    txtMessage.Text = sites.Count > 0 ? "Select a site collection of " + agent.AgentName : "No site collections are registered for " + agent.AgentName;
                }
                else
                {
                    txtMessage.Text = "Select an agent first";
                }
                lstSites.ItemsSource = sites;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectSite", "LoadSites", ex.Message);
            }
        }
    }
}
