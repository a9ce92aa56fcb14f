using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// The content step of the live compare (the snapshot task settings page builds it with
    /// the compare settings and the two sites, the inventory handler adds tree nodes to it, and
    /// RegisterAgent reloads its agents). It shows the source and the target site as trees; the
    /// node picked in each becomes that site's compared URL and scope.
    /// </summary>
    public partial class LiveCompareExplorer : Page
    {
        internal LiveCompareSettings liveCompareSettings;
        internal LiveCompareSettingsSite sourceSite;
        internal LiveCompareSettingsSite targetSite;
        internal bool editMode;
        private CancellationTokenSource cancellation = new CancellationTokenSource();

        public LiveCompareExplorer(LiveCompareSettings liveCompareSettings, LiveCompareSettingsSite sourceSite, LiveCompareSettingsSite targetSite, bool editMode)
        {
            InitializeComponent();
            this.liveCompareSettings = liveCompareSettings;
            this.sourceSite = sourceSite;
            this.targetSite = targetSite;
            this.editMode = editMode;
            SPSearchBox.Text = sourceSite.SourceSite.URL;
            SPTargetSearchBox.Text = targetSite.SourceSite.URL;
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            LoadConnectedAgents();
            if (tvSource.Items.Count == 0 && SPSearchBox.Text.Trim() != "")
                LoadSite(tvSource, sourceSite, SPSearchBox.Text.Trim());
            if (tvTarget.Items.Count == 0 && SPTargetSearchBox.Text.Trim() != "")
                LoadSite(tvTarget, targetSite, SPTargetSearchBox.Text.Trim());
        }

        private void Page_Unloaded(object sender, RoutedEventArgs e)
        {
            cancellation.Cancel();
            cancellation = new CancellationTokenSource();
        }

        /// <summary>
        /// Fills the agent list from the registered agents and selects the source site's agent.
        /// </summary>
        public void LoadConnectedAgents()
        {
            try
            {
                using (SharePointContext context = new SharePointContext(new DBConnectionString().GetConnectionString()))
                {
                    var agents = context.ProvisionAgents.AsNoTracking().ToList();
                    cmbAgents.ItemsSource = agents;
                    cmbAgents.SelectedItem = agents.FirstOrDefault(m => m.ServerName == sourceSite.SourceAgent.AgentName) ?? agents.FirstOrDefault();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareExplorer", "LoadConnectedAgents", ex.Message);
            }
        }

        private void btnConnectSource_Click(object sender, RoutedEventArgs e)
        {
            if (SPSearchBox.Text.Trim() != "")
                LoadSite(tvSource, sourceSite, SPSearchBox.Text.Trim());
        }

        private void btnConnectTarget_Click(object sender, RoutedEventArgs e)
        {
            if (SPTargetSearchBox.Text.Trim() != "")
                LoadSite(tvTarget, targetSite, SPTargetSearchBox.Text.Trim());
        }

        /// <summary>
        /// Clears the tree and loads the site at url into it, with the site's credentials.
        /// </summary>
        private void LoadSite(TreeView tree, LiveCompareSettingsSite site, string url)
        {
            tree.Items.Clear();
            txtStatus.Text = "Connecting to " + url + " ...";
            HttpRequestManager requestManager = new HttpRequestManager(ProfileManagerBase.GetNetworkCredential(site.SourceSite.DomainUserName), RequestParityProvider.GetRequestParity(), site.SourceSite.AuthenticationMode);
            tree.Tag = requestManager;
            CancellationToken token = cancellation.Token;
            Task.Factory.StartNew(() => LoadWeb(tree, requestManager, url, null, token));
        }

        private void LoadWeb(TreeView tree, HttpRequestManager requestManager, string url, TreeViewItem parent, CancellationToken token)
        {
            try
            {
                string message = string.Empty;
                SPWeb web = requestManager.Connect(url, ref message, null);
                if (web == null)
                {
                    SetStatus(string.IsNullOrEmpty(message) ? "Could not connect to " + url : message);
                    return;
                }
                TreeViewItem node = parent;
                if (parent == null)
                {
                    tree.Dispatcher.Invoke((Action)(() =>
                    {
                        node = NewNode(new NodeDetails(web.Title, web.Url, ((int)NodeType.Site).ToString(), web.Url, web.Url, web.ID.ToString()), true, false);
                        node.IsExpanded = true;
                        tree.Items.Add(node);
                    }));
                }
                if (token.IsCancellationRequested)
                    return;
                web.GetWebInventory(new InventoryHandler(this, web, web.Url, node, token, false));
                SetStatus(string.Empty);
            }
            catch (Exception ex)
            {
                SetStatus(ex.Message);
                ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareExplorer", "LoadWeb", ex.Message);
            }
        }

        private void SetStatus(string text)
        {
            txtStatus.Dispatcher.Invoke((Action)(() => txtStatus.Text = text));
        }

        /// <summary>
        /// A node whose header is a StackPanel (icon, title, count text) with the URL as tooltip and
        /// whose Tag is the details. An expandable node gets an empty child, loaded when expanded.
        /// </summary>
        private TreeViewItem NewNode(NodeDetails detail, bool isWeb, bool isExpandable)
        {
            StackPanel header = new StackPanel { Orientation = System.Windows.Controls.Orientation.Horizontal, ToolTip = detail.URL };
            header.Children.Add(new TextBlock { Text = isWeb ? "\u25A3 " : "\u25A4 " });
            header.Children.Add(new TextBlock { Text = detail.Title });
            header.Children.Add(new TextBlock { Margin = new Thickness(5, 0, 0, 0) });
            TreeViewItem treeViewItem = new TreeViewItem { Header = header, Tag = detail };
            if (isExpandable)
                treeViewItem.Items.Add(new TreeViewItem());
            return treeViewItem;
        }

        /// <summary>
        /// Adds a node for the details under item (the inventory handler's node), or makes it the
        /// root of the source tree when isFirstItem is set (handed back through item).
        /// </summary>
        public void CreateTreeNode(NodeDetails detail, bool isFirstItem, ref TreeViewItem item, bool isWeb, bool isExpandable)
        {
            TreeViewItem parentNode = item;
            Dispatcher.Invoke((Action)(() =>
            {
                TreeViewItem treeViewItem = NewNode(detail, isWeb, isExpandable && !isFirstItem);
                if (isFirstItem)
                {
                    parentNode = treeViewItem;
                    treeViewItem.IsExpanded = true;
                    tvSource.Items.Add(treeViewItem);
                }
                else
                {
                    parentNode.Items.Add(treeViewItem);
                }
            }), System.Windows.Threading.DispatcherPriority.Background);
            item = parentNode;
        }

        private void TreeView_Expanded(object sender, RoutedEventArgs e)
        {
            TreeView tree = sender as TreeView;
            TreeViewItem node = e.OriginalSource as TreeViewItem;
            HttpRequestManager requestManager = tree == null ? null : tree.Tag as HttpRequestManager;
            if (requestManager == null || node == null || node.Items.Count != 1 || !(node.Items[0] is TreeViewItem) || ((TreeViewItem)node.Items[0]).Tag != null)
                return;
            node.Items.Clear();
            NodeDetails detail = (NodeDetails)node.Tag;
            CancellationToken token = cancellation.Token;
            Task.Factory.StartNew(() => LoadWeb(tree, requestManager, detail.URL, node, token));
        }

        private void tvSource_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            SetSite(sourceSite, tvSource.SelectedItem as TreeViewItem);
        }

        private void tvTarget_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            SetSite(targetSite, tvTarget.SelectedItem as TreeViewItem);
        }

        /// <summary>
        /// The picked node becomes the site's compared object: the site (scope 1), a web (scope 2,
        /// its id) or a list (scope 3, its id and its web's id), with the node's URL.
        /// </summary>
        private void SetSite(LiveCompareSettingsSite site, TreeViewItem node)
        {
            NodeDetails detail = node == null ? null : node.Tag as NodeDetails;
            if (detail == null)
                return;
            int type = Convert.ToInt32(detail.Type);
            site.SourceSite.URL = detail.URL;
            if (type == (int)NodeType.Site)
            {
                site.SourceSite.Scope = 1;
            }
            else if (type == (int)NodeType.Web)
            {
                site.SourceSite.Scope = 2;
                site.SourceSite.WebId = detail.ID.ToLowerInvariant();
            }
            else
            {
                TreeViewItem parent = node.Parent as TreeViewItem;
                NodeDetails parentDetail = parent == null ? null : parent.Tag as NodeDetails;
                site.SourceSite.Scope = 3;
                site.SourceSite.ListId = detail.ID.ToLowerInvariant();
                site.SourceSite.WebId = parentDetail == null ? "" : parentDetail.ID.ToLowerInvariant();
            }
            SourceAgentFromList(site);
        }

        private void SourceAgentFromList(LiveCompareSettingsSite site)
        {
            ProvisionAgent agent = cmbAgents.SelectedItem as ProvisionAgent;
            if (agent != null)
            {
                site.SourceAgent.AgentName = agent.ServerName;
                site.SourceAgent.AgentPortNumber = agent.Port;
            }
        }
    }
}
