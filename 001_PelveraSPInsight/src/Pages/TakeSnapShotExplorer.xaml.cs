using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.UserControls;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// The content step of the snapshot wizard, used by TakeSnapShot and InventoryHandler. It connects to the site
    /// chosen on the site step, shows its webs and lists as a tree (the inventory handler adds the
    /// nodes) and, for the node picked, the snapshot components (SnapShotSettings). TakeSnapShot
    /// reads the picked node (its header's tooltip is the URL, its Tag the NodeDetails) and the
    /// settings when it saves the task.
    /// </summary>
    public partial class TakeSnapShotExplorer : Page
    {
        internal TakeSnapShot takeSnapShot;
        private HttpRequestManager requestManager;
        private CancellationTokenSource cancellation = new CancellationTokenSource();
        private string loadedUrl = string.Empty;

        public TakeSnapShotExplorer(TakeSnapShot takeSnapShot)
        {
            InitializeComponent();
            this.takeSnapShot = takeSnapShot;
            bSourceUrl.Text = takeSnapShot.m_TaskSettings.SourceSite.URL;
        }

        /// <summary>
        /// Loads the tree when the page is shown with a URL other than the one loaded (the site
        /// step may have picked another site).
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            if (bSourceUrl.Text.Trim() != "" && bSourceUrl.Text.Trim() != loadedUrl)
            {
                LoadSite(bSourceUrl.Text.Trim());
            }
        }

        private void Page_Unloaded(object sender, RoutedEventArgs e)
        {
            cancellation.Cancel();
            cancellation = new CancellationTokenSource();
        }

        private void btnConnect_Click(object sender, RoutedEventArgs e)
        {
            if (bSourceUrl.Text.Trim() == "")
            {
                txtStatus.Text = "Enter a SharePoint URL first.";
                return;
            }
            cancellation.Cancel();
            cancellation = new CancellationTokenSource();
            LoadSite(bSourceUrl.Text.Trim());
        }

        /// <summary>
        /// Clears the tree and the settings, then connects to the site at url (with the profile
        /// connected on the connect page, which the task's source keeps; with none, the task's
        /// own) and adds it as the root with its webs and lists.
        /// </summary>
        private void LoadSite(string url)
        {
            loadedUrl = url;
            tvSiteNAvigator.Items.Clear();
            retrieverSettingsparent.Children.Clear();
            txtStatus.Text = "Connecting to " + url + " ...";
            if (requestManager == null)
            {
                Home home = Application.Current.MainWindow as Home;
                if (home != null && home.homeviewmodel != null)
                    takeSnapShot.m_TaskSettings.SourceSite.DomainUserName = home.homeviewmodel.connectAgent.domainUserName;
                requestManager = new HttpRequestManager(ProfileManagerBase.GetNetworkCredential(takeSnapShot.m_TaskSettings.SourceSite.DomainUserName), RequestParityProvider.GetRequestParity(), SPAuthenticationMode.Default);
            }
            CancellationToken token = cancellation.Token;
            Task.Factory.StartNew(() => LoadWeb(url, null, token));
        }

        /// <summary>
        /// Connects to the web at url and adds its sub-webs and lists under parent; with no parent
        /// the web itself becomes the root (a Site node), and the task's source takes the id of
        /// its profile's user on that site, which the runner sends the agent.
        /// </summary>
        private void LoadWeb(string url, TreeViewItem parent, CancellationToken token)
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
                    takeSnapShot.m_TaskSettings.SourceSite.UserId = web.QueryUserID(takeSnapShot.m_TaskSettings.SourceSite.DomainUserName, UserIDQueryType.NetbiosDomainAndUsername, ref message);
                    CreateTreeNode(new NodeDetails(web.Title, web.Url, ((int)NodeType.Site).ToString(), web.Url, web.Url, web.ID.ToString()), true, ref node, true);
                }
                if (token.IsCancellationRequested)
                {
                    return;
                }
                InventoryHandler handler = new InventoryHandler(this, web, web.Url, node, token, false);
                web.GetWebInventory(handler);
                SetStatus(string.Empty);
            }
            catch (Exception ex)
            {
                SetStatus(ex.Message);
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TakeSnapShotExplorer", "LoadWeb", ex.Message);
            }
        }

        private void SetStatus(string text)
        {
            txtStatus.Dispatcher.Invoke((Action)(() => txtStatus.Text = text));
        }

        /// <summary>
        /// Adds a node for the details: as the tree's root when isFirstItem is set (handed back
        /// through item), else under item. The header is a StackPanel (icon, title, count text)
        /// whose tooltip is the node's URL. A web gets an empty child so that it can be expanded
        /// and loaded then.
        /// </summary>
        public void CreateTreeNode(NodeDetails detail, bool isFirstItem, ref TreeViewItem item, bool isWeb)
        {
            TreeViewItem parentNode = item;
            tvSiteNAvigator.Dispatcher.Invoke((Action)(() =>
            {
                StackPanel header = new StackPanel { Orientation = System.Windows.Controls.Orientation.Horizontal, ToolTip = detail.URL };
                header.Children.Add(new TextBlock { Text = isWeb ? "\u25A3 " : "\u25A4 " });
                header.Children.Add(new TextBlock { Text = detail.Title });
                header.Children.Add(new TextBlock { Margin = new Thickness(5, 0, 0, 0) });
                TreeViewItem treeViewItem = new TreeViewItem { Header = header, Tag = detail };
                if (isWeb && !isFirstItem)
                {
                    treeViewItem.Items.Add(new TreeViewItem());
                }
                if (isFirstItem)
                {
                    parentNode = treeViewItem;
                    treeViewItem.IsExpanded = true;
                    treeViewItem.IsSelected = true;
                    tvSiteNAvigator.Items.Add(treeViewItem);
                }
                else
                {
                    parentNode.Items.Add(treeViewItem);
                }
            }), System.Windows.Threading.DispatcherPriority.Background);
            item = parentNode;
        }

        /// <summary>
        /// Loads a web node's sub-webs and lists the first time it is expanded (it then holds only
        /// the empty child CreateTreeNode gave it).
        /// </summary>
        private void tvSiteNAvigator_Expanded(object sender, RoutedEventArgs e)
        {
            TreeViewItem node = e.OriginalSource as TreeViewItem;
            if (node == null || node.Items.Count != 1 || !(node.Items[0] is TreeViewItem) || ((TreeViewItem)node.Items[0]).Tag != null)
            {
                return;
            }
            node.Items.Clear();
            NodeDetails detail = (NodeDetails)node.Tag;
            CancellationToken token = cancellation.Token;
            Task.Factory.StartNew(() => LoadWeb(detail.URL, node, token));
        }

        /// <summary>
        /// Shows the snapshot components for the node picked: those of a site for the root or a
        /// web, those of a list for a list.
        /// </summary>
        private void tvSiteNAvigator_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            TreeViewItem node = tvSiteNAvigator.SelectedItem as TreeViewItem;
            NodeDetails detail = node == null ? null : node.Tag as NodeDetails;
            retrieverSettingsparent.Children.Clear();
            if (detail == null)
            {
                return;
            }
            int type = Convert.ToInt32(detail.Type);
            string scope = (type == (int)NodeType.Site || type == (int)NodeType.Web) ? "Site" : "List";
            retrieverSettingsparent.Children.Add(new SnapShotSettings(scope));
        }
    }
}
