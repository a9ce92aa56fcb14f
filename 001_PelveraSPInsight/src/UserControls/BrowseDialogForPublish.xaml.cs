using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Pages;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// The program's own browse dialog. It shows the site at a SharePoint URL with its
    /// sub-sites and lists as a tree, and hands the URL picked back to the page or window that
    /// opened it. The constructors for each opener are in BrowseDialogForPublish.[Opener].cs.
    /// </summary>
    public partial class BrowseDialogForPublish : Window
    {
        internal BrowseType browseType;
        internal string topSiteUrl = string.Empty;
        internal string userName = string.Empty;
        internal ExportType exportType;
        /// <summary>Set while an opener uses the dialog; the opener clears it when it is done.</summary>
        internal bool BrowseOjectActive;
        /// <summary>The URL picked with OK; empty when the dialog was cancelled.</summary>
        internal string SelectedUrl = string.Empty;
        internal HttpRequestManager requestManager;
        private Action<string> urlSelected;
        private CancellationTokenSource cancellation = new CancellationTokenSource();

        private BrowseDialogForPublish(BrowseType browseType, Action<string> urlSelected)
        {
            InitializeComponent();
            this.browseType = browseType;
            this.urlSelected = urlSelected;
            BrowseOjectActive = true;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrEmpty(topSiteUrl))
            {
                txtStatus.Text = "Enter a SharePoint URL first.";
                return;
            }
            if (requestManager == null)
            {
                requestManager = new HttpRequestManager(ProfileManagerBase.GetNetworkCredential(userName), RequestParityProvider.GetRequestParity(), SPAuthenticationMode.Default);
            }
            txtStatus.Text = "Connecting to " + topSiteUrl + " ...";
            string url = topSiteUrl;
            CancellationToken token = cancellation.Token;
            Task.Factory.StartNew(() => LoadWeb(url, null, token));
        }

        /// <summary>
        /// Connects to the web at the URL and adds it (as the root when parent is null) with its
        /// sub-sites and lists to the tree.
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
                    CreateTreeNode(new NodeDetails(web.Title, web.Url, "Web", web.Url, web.Url, string.Empty), true, ref node, true);
                }
                foreach (SPWeb subWeb in web.Webs)
                {
                    if (token.IsCancellationRequested) return;
                    CreateTreeNode(new NodeDetails(subWeb.Title, subWeb.Url, "Web", subWeb.Url, subWeb.Url, string.Empty), false, ref node, true);
                }
                foreach (SPList list in web.Lists)
                {
                    if (token.IsCancellationRequested) return;
                    CreateTreeNode(new NodeDetails(list.Title, list.AbsoluteUrl, "List", list.AbsoluteUrl, web.Url, list.ID.ToString()), false, ref node, false);
                }
                SetStatus(string.Empty);
            }
            catch (Exception ex)
            {
                SetStatus(ex.Message);
                ErrorLog.ActiveErrorLogWriter.WriteToLog("BrowseDialogForPublish", "LoadWeb", ex.Message);
            }
        }

        private void SetStatus(string text)
        {
            txtStatus.Dispatcher.Invoke((Action)(() => txtStatus.Text = text));
        }

        /// <summary>
        /// Adds a node for the details to the tree: as its root when isFirstItem is set (handed
        /// back through item), else under item. A web node gets an empty child so that it can be
        /// expanded and its contents loaded then.
        /// </summary>
        public void CreateTreeNode(NodeDetails detail, bool isFirstItem, ref TreeViewItem item, bool isWeb)
        {
            TreeViewItem parentNode = item;
            SourceView.Dispatcher.Invoke((Action)(() =>
            {
                TreeViewItem treeViewItem = new TreeViewItem();
                treeViewItem.Header = detail.Title;
                treeViewItem.ToolTip = detail.URL;
                treeViewItem.Tag = detail;
                if (isWeb && !isFirstItem)
                {
                    treeViewItem.Items.Add(new TreeViewItem());
                }
                if (isFirstItem)
                {
                    parentNode = treeViewItem;
                    treeViewItem.IsExpanded = true;
                    SourceView.Items.Add(treeViewItem);
                }
                else
                {
                    parentNode.Items.Add(treeViewItem);
                }
            }), System.Windows.Threading.DispatcherPriority.Background);
            item = parentNode;
        }

        /// <summary>
        /// Loads a web node's sub-sites and lists the first time it is expanded (it then holds
        /// only the empty child that CreateTreeNode gave it).
        /// </summary>
        private void SourceView_Expanded(object sender, RoutedEventArgs e)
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

        private void SourceView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            TreeViewItem node = SourceView.SelectedItem as TreeViewItem;
            NodeDetails detail = node == null ? null : node.Tag as NodeDetails;
            txtSelectedUrl.Text = detail == null ? string.Empty : detail.URL;
            btnOk.IsEnabled = detail != null;
        }

        private void SourceView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (btnOk.IsEnabled)
            {
                btnOk_Click(sender, e);
            }
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            SelectedUrl = txtSelectedUrl.Text;
            if (urlSelected != null)
            {
                urlSelected(SelectedUrl);
            }
            Close();
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            cancellation.Cancel();
        }
    }
}
