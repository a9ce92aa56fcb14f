/*
 * Receives inventory results for one SharePoint web through OnCollect and turns them into tree
 * updates. In size-only mode it counts folders (ObjectType 2) and items (ObjectType 3), sums item
 * sizes when BaseType is 1, and rewrites a summary label in the tree node's header on the node's
 * UI thread. In the other mode it builds NodeDetails for ObjectType 0 and 1 and hands them to the
 * page or dialog given to the constructor. The counters last as long as the instance, and BaseType
 * must be set before results arrive for sizes to be summed.
 */
using System;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using System.Threading;
using System.Windows.Controls;
using Pelvera.SharePoint.ObjectModel;
using System.Windows.Threading;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.Pages;
using Pelvera.SPInsight.Core.Models;
using System.Globalization;

namespace Pelvera.SPInsight.Pages
{
    public class InventoryHandler : ICollectInventoryRequest
    {
        /// <summary>
        /// Supplies the Url stored in each NodeDetails and the request manager that is cancelled
        /// once the token fires.
        /// </summary>
        private SPWeb web;
        private string nodeUrl;
        /// <summary>
        /// The node that results attach to. It is passed by ref to CreateTreeNode, so a callee that
        /// reassigns it redirects all later results to the new node.
        /// </summary>
        private TreeViewItem treeNode;
        private ReportOptions reportOptions;
        private BrowseDialogForPublish browseDialog;
        private TakeSnapShotExplorer snapShotExplorer;
        private LiveCompareExplorer liveCompareExplorer;
        /// <summary>
        /// Checked at the start of each callback; once it is set, results are dropped.
        /// </summary>
        private CancellationToken token;
        /// <summary>
        /// Running totals for size-only mode. They are never reset, so they cover every result this
        /// instance has seen.
        /// </summary>
        private int folderCount;
        private int itemCount;
        private double totalSize;
        /// <summary>
        /// Defaults to 0, so sizes are summed only after the caller sets BaseType to 1. Items are
        /// counted either way.
        /// </summary>
        private int baseType;

        /// <summary>
        /// Chooses between counting (true) and building tree nodes (false); CollectSizeOnly can
        /// switch it after construction.
        /// </summary>
        private bool _CollectSizeOnly;

        /// <summary>
        /// Each constructor stores exactly one owner, here reportOptions, and leaves the other
        /// three null. OnCollect finds the owner by testing each one for null.
        /// </summary>
        public InventoryHandler(ReportOptions page, SPWeb web, string nodeUrl, TreeViewItem treeNode, CancellationToken token, bool sizeOnly)
        {
            this.web = web;
            this.nodeUrl = nodeUrl;
            this.treeNode = treeNode;
            this.token = token;
            this.reportOptions = page;
            _CollectSizeOnly = sizeOnly;
        }

        public InventoryHandler(BrowseDialogForPublish browse, SPWeb web, string nodeUrl, TreeViewItem treeNode, CancellationToken token, bool sizeOnly)
        {
            this.web = web;
            this.nodeUrl = nodeUrl;
            this.treeNode = treeNode;
            this.token = token;
            this.browseDialog = browse;
            _CollectSizeOnly = sizeOnly;
        }

        public InventoryHandler(TakeSnapShotExplorer page, SPWeb web, string nodeUrl, TreeViewItem treeNode, CancellationToken token, bool sizeOnly)
        {
            this.web = web;
            this.nodeUrl = nodeUrl;
            this.treeNode = treeNode;
            this.token = token;
            this.snapShotExplorer = page;
            _CollectSizeOnly = sizeOnly;
        }

        public InventoryHandler(LiveCompareExplorer page, SPWeb web, string nodeUrl, TreeViewItem treeNode, CancellationToken token, bool sizeOnly)
        {
            this.web = web;
            this.nodeUrl = nodeUrl;
            this.treeNode = treeNode;
            this.token = token;
            this.liveCompareExplorer = page;
            _CollectSizeOnly = sizeOnly;
        }

        /// <summary>
        /// Called once per inventory result. In tree mode, ObjectType values other than 0 and 1 are
        /// ignored. In size mode they leave the counts unchanged but still refresh the label.
        /// </summary>
        public void OnCollect(InventoryRequestResult result)
        {
            if (!token.IsCancellationRequested)
            {
                if (_CollectSizeOnly)
                {
                    if (result.ObjectType == 2)
                    {
                        folderCount++;
                    }
                    else if (result.ObjectType == 3)
                    {
                        itemCount++;
                        // With any other BaseType the size total stays at 0.00 while items are
                        // still counted.
                        if (baseType == 1)
                        {
                            totalSize += result.Size;
                        }
                    }

                    // WPF elements can only be touched on their owning thread. Invoke runs the
                    // update on that thread and blocks this callback until the update finishes.
                    Dispatcher dispatcher = this.treeNode.Dispatcher;
                    dispatcher.Invoke(new Action(() =>
                    {
                        // Assumes the header is a StackPanel whose third child is a TextBlock; any
                        // other layout throws here. For example, 3 folders, 10 items and sizes
                        // summing to 2.5 give "[3 folders, 10 items, 2.50 MB]". InvariantCulture
                        // makes the decimal separator a dot in every culture.
                        StackPanel nodeHeaderPanel = (StackPanel)this.treeNode.Header;
                        TextBlock nodeCount = (TextBlock)nodeHeaderPanel.Children[2];
                        nodeCount.Text = string.Format("[{0} folders, {1} items, {2} MB]", folderCount.ToString(), itemCount.ToString(), totalSize.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture));

                    }));
                }
                else
                {
                    // Owners are tested in this fixed order. Only the owner set by the constructor
                    // is non-null, so at most one branch runs.
                    if (snapShotExplorer != null)
                    {
                        // ObjectType 0 gets the type string "1", which is the value of
                        // ListType.Site, and true as the last argument. ObjectType 1 gets its own
                        // ListType and false.
                        if (result.ObjectType == 0)
                        {
                            // Trim removes braces only at the ends of the ID, so "{abc}" becomes
                            // "abc".
                            NodeDetails nodeDetails = new NodeDetails(result.ItemName, result.SourceURL, "1", result.SourceURL, this.web.Url, result.ID.Trim(new char[] { '{', '}' }));
                            snapShotExplorer.CreateTreeNode(nodeDetails, false, ref treeNode, true);
                        }
                        else if (result.ObjectType == 1)
                        {
                            NodeDetails nodeDetails = new NodeDetails(result.ItemName, result.SourceURL, result.ListType.ToString(), result.SourceURL, this.web.Url, result.ID.Trim(new char[] { '{', '}' }));
                            snapShotExplorer.CreateTreeNode(nodeDetails, false, ref treeNode, false);
                        }
                    }
                    else if (liveCompareExplorer != null)
                    {
                        if (result.ObjectType == 0)
                        {
                            NodeDetails nodeDetails = new NodeDetails(result.ItemName, result.SourceURL, "1", result.SourceURL, this.web.Url, result.ID.Trim(new char[] { '{', '}' }));
                            // The live compare page takes one extra flag, which is true here and
                            // false for ObjectType 1.
                            liveCompareExplorer.CreateTreeNode(nodeDetails, false, ref treeNode, true, true);
                        }
                        else if (result.ObjectType == 1)
                        {
                            NodeDetails nodeDetails = new NodeDetails(result.ItemName, result.SourceURL, result.ListType.ToString(), result.SourceURL, this.web.Url, result.ID.Trim(new char[] { '{', '}' }));
                            liveCompareExplorer.CreateTreeNode(nodeDetails, false, ref treeNode, false, false);
                        }
                    }
                    else if (reportOptions != null)
                    {
                        if (result.ObjectType == 0)
                        {
                            NodeDetails nodeDetails = new NodeDetails(result.ItemName, result.SourceURL, "1", result.SourceURL, this.web.Url, result.ID.Trim(new char[] { '{', '}' }));
                            this.reportOptions.CreateTreeNode(nodeDetails, false, ref treeNode, true);
                        }
                        else if (result.ObjectType == 1)
                        {
                            NodeDetails nodeDetails = new NodeDetails(result.ItemName, result.SourceURL, result.ListType.ToString(), result.SourceURL, this.web.Url, result.ID.Trim(new char[] { '{', '}' }));
                            this.reportOptions.CreateTreeNode(nodeDetails, false, ref treeNode, false);
                        }
                    }
                    else if (browseDialog != null)
                    {
                        if (result.ObjectType == 0)
                        {
                            NodeDetails nodeDetails = new NodeDetails(result.ItemName, result.SourceURL, "1", result.SourceURL, this.web.Url, result.ID.Trim(new char[] { '{', '}' }));
                            browseDialog.CreateTreeNode(nodeDetails, false, ref treeNode, true);
                        }
                        else if (result.ObjectType == 1)
                        {
                            NodeDetails nodeDetails = new NodeDetails(result.ItemName, result.SourceURL, result.ListType.ToString(), result.SourceURL, this.web.Url, result.ID.Trim(new char[] { '{', '}' }));
                            browseDialog.CreateTreeNode(nodeDetails, false, ref treeNode, false);
                        }
                    }
                }
            }
            else
            {
                // Runs on every callback that arrives after cancellation, so the cancel may be
                // issued many times. The result itself is discarded.
                web.RequestManager.CancelRequest(RequestType.Others);
            }
        }

        /// <summary>
        /// Returns the URL passed to the constructor; assignments to it are ignored.
        /// </summary>
        public string Url
        {
            get
            {
                return this.nodeUrl;
            }
            set
            {
            }
        }

        public bool CollectSizeOnly
        {
            get
            {
                return _CollectSizeOnly;
            }
            set
            {
                _CollectSizeOnly = value;
            }
        }


        /// <summary>
        /// Only the value 1 makes OnCollect add item sizes.
        /// </summary>
        public int BaseType
        {
            get
            {
                return baseType;
            }
            set
            {
                baseType = value;
            }
        }
    }
}
