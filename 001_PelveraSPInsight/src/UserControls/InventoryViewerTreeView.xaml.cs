using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// The inventory tree of a snapshot, used by InventoryViewForm, the result and export pages. InventoryViewForm
    /// gives it the root nodes (a web or the lists of the snapshot) read from the database; it adds
    /// each web's sub-webs and lists under them, and shows the picked node's properties in the
    /// form's list view. The export pages read the picked node (a TreeViewItemData).
    /// </summary>
    public partial class InventoryViewerTreeView : UserControl
    {
        internal InventoryViewForm inventoryViewForm;
        internal SharePointContext db;
        private Dictionary<TreeViewItemData, object> nodeRows = new Dictionary<TreeViewItemData, object>();

        // The names the result, e-mail and publish pages use for the tree.
        internal TreeView InventoryTree { get { return treeView; } }
        internal TreeView inventoryTree { get { return treeView; } }
        internal TreeView tvReportData { get { return treeView; } }

        public InventoryViewerTreeView(InventoryViewForm inventoryViewForm, SharePointContext db)
        {
            InitializeComponent();
            this.inventoryViewForm = inventoryViewForm;
            this.db = db;
        }

        public InventoryViewerTreeView(InventoryViewForm inventoryViewForm)
            : this(inventoryViewForm, inventoryViewForm.db)
        {
        }

        /// <summary>
        /// Adds the web's sub-webs (each with its own content) and lists of the same snapshot job
        /// under node.
        /// </summary>
        public async Task AddWebNode(TreeViewItemData node, Web web)
        {
            nodeRows[node] = web;
            node.Url = web.Url;
            foreach (Web subWeb in inventoryViewForm._web.Where(m => m.JobId == web.JobId && m.ParentWebId == web.ID && m.ID != web.ID).ToList())
            {
                TreeViewItemData child = new TreeViewItemData
                {
                    JobId = subWeb.JobId,
                    UniqueId = subWeb.uniqueId,
                    NodeType = SPTreeNodeType.Site,
                    Title = subWeb.Title,
                    Text = subWeb.Title,
                    Family = node.Family,
                    Image = "../Images/SharePointFoundation16.png",
                    Tag = subWeb.uniqueId,
                    IsContainer = true,
                    CurrentParent = node,
                    Children = new ObservableCollection<TreeViewItemData>()
                };
                await AddWebNode(child, subWeb);
                node.Children.Add(child);
            }
            foreach (List list in inventoryViewForm._list.Where(m => m.JobId == web.JobId && m.ParentWebID == web.ID).ToList())
            {
                TreeViewItemData child = new TreeViewItemData
                {
                    JobId = list.JobId,
                    UniqueId = list.uniqueId,
                    NodeType = SPTreeNodeType.List,
                    Title = list.Title,
                    Text = list.Title,
                    Family = node.Family,
                    Image = "/Images/itgen.png",
                    IsContainer = false,
                    CurrentParent = node,
                    Children = new ObservableCollection<TreeViewItemData>()
                };
                await AddListNode(child, list);
                node.Children.Add(child);
            }
        }

        /// <summary>
        /// Fills a list node from its row: the item count and the list's URL.
        /// </summary>
        public Task AddListNode(TreeViewItemData node, List list)
        {
            nodeRows[node] = list;
            int count;
            node.ItemsCount = int.TryParse(list.ItemCount, out count) ? count : 0;
            node.Url = list.DefaultViewUrl;
            node.IsListAndLib = true;
            return Task.FromResult(0);
        }

        /// <summary>
        /// Shows the picked node's row as Property / Value lines in the form's list view.
        /// </summary>
        private void treeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            try
            {
                TreeViewItemData node = treeView.SelectedItem as TreeViewItemData;
                object row;
                if (node == null || !nodeRows.TryGetValue(node, out row))
                {
                    return;
                }
                var properties = row.GetType().GetProperties()
                    .Where(p => p.CanRead && p.GetIndexParameters().Length == 0 && (p.PropertyType.IsValueType || p.PropertyType == typeof(string)))
                    .Select(p => new KeyValuePair<string, string>(p.Name, Convert.ToString(p.GetValue(row, null))))
                    .ToList();
                GridView gridView = inventoryViewForm.sPGridView;
                if (gridView.Columns.Count == 0)
                {
                    gridView.Columns.Add(new GridViewColumn { Header = "Property", DisplayMemberBinding = new System.Windows.Data.Binding("Key") });
                    gridView.Columns.Add(new GridViewColumn { Header = "Value", DisplayMemberBinding = new System.Windows.Data.Binding("Value") });
                }
                inventoryViewForm.sPListView.ItemsSource = properties;
                inventoryViewForm.sPListView.Visibility = Visibility.Visible;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryViewerTreeView", "treeView_SelectedItemChanged", ex.Message);
            }
        }
    }
}
