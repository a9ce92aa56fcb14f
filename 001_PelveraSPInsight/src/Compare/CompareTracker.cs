/*
 * Runs a compare of two inventory snapshots from the main window. LoadInventory clears the tree
 * grid, then on a thread-pool task runs StartInventory and afterwards
 * ProcessHelper.CreateDifference. CreateDifference calls MergeData for each node kind that
 * LoadedNodeTypes reports and stops early once the shared tokenSource is cancelled. The main
 * window's farm tracker button cancels that token. A separate path, started by RecursiveCall,
 * diffs the old and new tree item lists every 500 ms and reloads the items whose kind was added or
 * deleted.
 */
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.UI;
using System;

using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Forms;
using System.Collections.Generic;
using Pelvera.Windows.Application.Logging;
using System.Collections.Concurrent;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        public List<InventorySettings> _settings = new List<InventorySettings>();
        DBConnectionString DBConnectionString = new DBConnectionString();
        TreeListView _treelistView;
        TreeGridView _treeGridView;
        AgentType _agentType;
        ImageList _imageList;
        List<WebApplication> WebApplicationCollection = new List<WebApplication>();
        List<SiteCollection> SiteCollectionCollection = new List<SiteCollection>();
        List<Web> compareDataModelWebs = new List<Web>();
        List<List> compareDataModelList = new List<List>();
        List<Farm> compareDataModelFarm = new List<Farm>();
        List<SPTreeNode> spTreeNodeInfoList = new List<SPTreeNode>();
        List<SPTreeNodeInformation> nodeInfoList = new List<SPTreeNodeInformation>();
        Dictionary<SPTreeNodeType, string> dictionarynodes = new Dictionary<SPTreeNodeType, string>();
        ProcessStatusUpdater processStatusUpdater = new ProcessStatusUpdater(true);
        SharePointContext _spCtx;
        Home home;
        TreeViewUserControl treeViewUserControl;
        internal CancellationTokenSource tokenSource = new CancellationTokenSource();
        bool _isRenderCompleted;
        List<TreeViewItemData> TreeViewItemDataOld = new List<TreeViewItemData>();
        List<TreeViewItemData> TreeViewItemDataNew = new List<TreeViewItemData>();
        List<TreeViewItemData> NodesTotalInOld = new List<TreeViewItemData>();
        List<TreeViewItemData> NodesTotalInNew = new List<TreeViewItemData>();

        public CompareTracker(List<InventorySettings> settings, TreeGridView treeGridView, ImageList imageList, TreeListView treelistView)
        {
            _settings = settings;
            _treeGridView = treeGridView;
            _imageList = imageList;
            _treelistView = treelistView;
            // The main window must be a Home; otherwise the as-cast yields null and the event
            // subscription on the next line throws a NullReferenceException.
            home = System.Windows.Application.Current.MainWindow as Home;
            home.CBtnFarmTracker.Click += CBtnFarmTracker_Click;
        }
        private void CBtnFarmTracker_Click(object sender, RoutedEventArgs e)
        {
            if (tokenSource != null)
            {
                // CreateDifference checks this token before each node kind, so the kind already in
                // progress is not interrupted from here.
                tokenSource.Cancel();
                home.FarmTrackerStatusTxt.Text = "Retrieving Cancelled";
                home.CBtnFTLoading.Visibility = Visibility.Collapsed;
                home.CBtnFarmTracker.Visibility = Visibility.Collapsed;
            }
        }
        public void LoadInventory()
        {
            // The first child of grdTree is expected to be a TreeViewUserControl; if it is not,
            // the as-cast leaves this field null.
            treeViewUserControl = _treelistView.grdTree.Children[0] as TreeViewUserControl;

            // Clearing happens on the calling thread, before any background work starts.
            _treeGridView.Nodes.Clear();

            // StartInventory must finish before differences are created. The task is not returned,
            // so LoadInventory returns immediately.
            Task.Run(async () =>
            {
                await StartInventory();
                await ProcessHelper.CreateDifference(this);

            });
        }

        /// <summary>
        /// The node kinds the loaded inventory holds data for, in the order their differences are
        /// marked.
        /// </summary>
        internal List<SPTreeNodeType> LoadedNodeTypes()
        {
            // The order is Farm, then Site_Collections, then Web. For example, if farms and webs
            // are loaded but no site collections, the result is [Farm, Web]. Web applications and
            // lists are not consulted.
            List<SPTreeNodeType> types = new List<SPTreeNodeType>();
            if (compareDataModelFarm.Count > 0)
                types.Add(SPTreeNodeType.Farm);
            if (SiteCollectionCollection.Count > 0)
                types.Add(SPTreeNodeType.Site_Collections);
            if (compareDataModelWebs.Count > 0)
                types.Add(SPTreeNodeType.Web);
            return types;
        }

        public void assignNodeInformation(TreeViewItemData treeviewItemData)
        {
            // Every descendant receives the same nodeInfoList reference, not a copy. The root
            // passed in is not assigned, and its Children must not be null.
            foreach (TreeViewItemData data in treeviewItemData.Children)
            {
                data.TreeNodeInformationList = nodeInfoList;
                if (data.Children != null && data.Children.Count > 0)
                {
                    assignNodeInformation(data);
                }
            }
        }
         
        public void RecursiveCall()
        {
            // The timer is not kept in a field. Its AutoReset defaults to true, so CompareTreeView
            // fires every 500 ms on thread-pool threads.
            System.Timers.Timer aTimer = new System.Timers.Timer();
            aTimer.Elapsed += CompareTreeView;
            aTimer.Interval = 500;
            aTimer.Start();
        }
        public void CompareTreeView(object sender, ElapsedEventArgs e)
        {
            try
            {
                LoadTreeViewDifferences();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "CompareTreeView()", ex);
            }
        }
        public async Task LoadTreeViewDifferences()
        {

            // NodesAdded and NodeDeleted flag whether the matching lists hold entries.
            var nodeDifferences = ComparisonExtensions.Difference(TreeViewItemDataOld, TreeViewItemDataNew);

            if (nodeDifferences.NodesAdded)
            {
                foreach (var treeViewItemData in nodeDifferences.NodesAddedList)
                {
                    // Kinds reported as added are looked up in NodesTotalInOld; kinds reported as
                    // deleted are looked up in NodesTotalInNew.
                    LoadTreeViewItems(NodesTotalInOld, treeViewItemData.TreeViewItemType);
                }
            }
            if (nodeDifferences.NodeDeleted)
            {
                foreach (var treeViewItemData in nodeDifferences.NodeDeletedList)
                {
                    LoadTreeViewItems(NodesTotalInNew, treeViewItemData.TreeViewItemType);
                }
            }
        }
        public void LoadTreeViewItems(List<TreeViewItemData> itemCollection, SPTreeNodeType type)
        {
            foreach (var item in itemCollection)
            {
                // A matching item is loaded and its own children are not searched further. A
                // non-matching item is searched recursively. For example, with type Web and a Farm
                // > Site > Web chain, only the Web item is loaded.
                if (item.TreeViewItemType == type)
                {
                    LoadTreeView(item);
                }
                else if (item.Children != null && item.Children.Count > 0)
                {
                    // ToList hands the recursive call a snapshot of the children.
                    LoadTreeViewItems(item.Children.ToList(), type);
                }
            }
        }
    }

    /// <summary>
    /// Marks the differences of a compare once both sides are loaded.
    /// </summary>
    internal static class ProcessHelper
    {
        /// <summary>
        /// Each node kind the inventory holds data for is loaded into its Source/Target tables,
        /// its changes are tracked and the tree grid is refreshed; a cancelled compare stops here.
        /// </summary>
        public static async Task CreateDifference(CompareTracker tracker)
        {
            foreach (SPTreeNodeType nodeType in tracker.LoadedNodeTypes())
            {
                // The check runs before each kind, so a cancel skips every remaining kind.
                if (tracker.tokenSource.IsCancellationRequested)
                    return;
                await tracker.MergeData(nodeType, true);
            }
        }
    }
}
