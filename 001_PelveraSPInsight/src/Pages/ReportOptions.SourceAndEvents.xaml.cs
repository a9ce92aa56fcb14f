/*
 * Drives the report options page: it connects to a SharePoint URL through requestManager, reads
 * lists and folders into the source tree, and turns the selected tree node into scope settings on
 * taskSettings. Tree nodes are built on the SourceView dispatcher. Reloading a node
 * (TVs_Collapsed) runs the URL overload of EnumerateList on a background task, shows a spinner in
 * the node header while it runs, and restores the icon in a continuation. The other handlers show,
 * hide, enable or disable scope, user, export, mail and publish controls, and several open modal
 * dialogs whose result is read afterwards from SelectedDockitDocURL or ExportSettings. State
 * shared across handlers includes taskSettings, selectedReportName, selectedEffectivePermsSites
 * and the cancellationTokenSource field.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;

using ListType = Pelvera.SPInsight.Core.Models.ListType;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ReportOptions.xaml
    /// </summary>
    public partial class ReportOptions : Page
    {
        #region GetSourceObject

        /// <summary>
        /// Connects to the source URL and enumerates the list or folder it points to.
        /// </summary>
        /// <param name="p_StrSourceObjectURL">The SharePoint object URL.</param>
        /// <param name="p_TreeViewItem">The tree node to fill.</param>
        /// <param name="m_CancellationToken">The cancellation token.</param>
        /// <param name="p_SPSourceWeb">The SharePoint web reference.</param>
        /// <returns>Node detail collection</returns>
        private Dictionary<int, NodeDetails> GetSourceObject(string p_StrSourceObjectURL, TreeViewItem p_TreeViewItem, ref CancellationToken m_CancellationToken, SPWeb p_SPSourceWeb)
        {
            object l_ObjInfoObject = null;
            bool l_IsConnected = true;
            Dictionary<int, NodeDetails> l_NodeDetails = new Dictionary<int, NodeDetails>();

            try
            {
                try
                {
                    // Trailing slashes are removed before connecting. TrimEnd strips every
                    // trailing '/', so "site/Docs//" becomes "site/Docs". The same trimmed string
                    // is later passed to GetRemoteObject, so both calls see one form of the URL.
                    if (p_StrSourceObjectURL.EndsWith("/"))
                    {
                        p_StrSourceObjectURL = p_StrSourceObjectURL.TrimEnd(new[] { '/' });
                    }

                    string l_BucketFilePath = string.Empty;
                    // The connected web overwrites the p_SPSourceWeb argument. Because the
                    // parameter is not ref, the caller's reference is unchanged, and the value
                    // passed in is never used.
                    p_SPSourceWeb = requestManager.Connect(p_StrSourceObjectURL, ref l_BucketFilePath, null);
                }

                catch (Exception ex)
                {
                    // A failed connection is shown and flagged rather than rethrown, so the object
                    // lookup below is skipped and the method returns normally.
                    l_IsConnected = false;
                    MessageBox.Show(ex.Message, "Dockit SharePoint Manager");
                }

                if (l_IsConnected)
                {

                    // GetRemoteObject reports the kind of object through l_Type. The switch has no
                    // default branch, so any kind other than List or Folder leaves the tree node
                    // untouched.
                    RemoteObjectType l_Type = RemoteObjectType.Unknown;
                    l_ObjInfoObject = p_SPSourceWeb.GetRemoteObject(p_StrSourceObjectURL, ref l_Type);
                    switch (l_Type)
                    {

                        case RemoteObjectType.List:
                            SPList l_SPList = (SPList)l_ObjInfoObject;
                            EnumerateListItems(l_SPList, p_TreeViewItem, ref m_CancellationToken);
                            break;
                        case RemoteObjectType.Folder:
                            // A folder URL is handed to ProcessItems together with its containing
                            // list, and node numbering for it starts at 1.
                            int NodeId = 1;
                            SPFolder l_SPSubFolder = (SPFolder)l_ObjInfoObject;
                            ProcessItems(l_SPSubFolder.ContainingList, l_SPSubFolder, p_TreeViewItem, ref NodeId, l_SPSubFolder.AbsoluteUrl, ref m_CancellationToken);
                            break;

                    }

                }
            }

            #region Catch

            catch (Exception ex)
            {
                // Errors raised after connecting, such as in the lookup, the casts or the
                // enumeration, are shown in a message box titled with the method name.
                MessageBox.Show(ex.Message, "GetSourceObject");
            }

            #endregion

            return l_NodeDetails;
        }

        #endregion

        #region EnumerateList

        /// <summary>
        /// Collects the lists of a site.
        /// </summary>
        /// <param name="p_SPSourceWeb">The SharePoint web reference.</param>
        /// <param name="m_CancellationToken">The cancellation token.</param>
        /// <param name="p_TreeViewItem">The tree node to fill.</param>
        private void EnumerateList(SPWeb p_SPSourceWeb, ref CancellationToken m_CancellationToken, TreeViewItem p_TreeViewItem)
        {
            try
            {
                // The handler is bound to this page, the web's own URL and the tree node to fill.
                // The final false differs from the true passed by the URL overload of
                // EnumerateList.
                InventoryHandler l_InventoryHandler = new InventoryHandler(this, p_SPSourceWeb, p_SPSourceWeb.Url, p_TreeViewItem, m_CancellationToken, false);
                // SP2003 webs use the SOAP inventory call. Every other version family uses
                // GetListInventory, whose flag is true only for the "Checked Out Documents
                // (Library Only)" report.
                if (p_SPSourceWeb.Version.Family != Pelvera.SharePoint.Remoting.SPVersionFamily.SP2003)
                {
                    if (selectedReportName == "Checked Out Documents (Library Only)")
                    {
                        p_SPSourceWeb.GetListInventory(l_InventoryHandler, true);
                    }
                    else
                    {
                        p_SPSourceWeb.GetListInventory(l_InventoryHandler, false);
                    }
                }
                else
                {
                    p_SPSourceWeb.GetSoapListInventory(l_InventoryHandler, false);
                }
            }
            #region Catch

            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "EnumerateList");
            }

            #endregion

        }

        #endregion

        #region EnumerateDirectories

        /// <summary>
        /// Collects the sub folders in a folder.
        /// </summary>
        /// <param name="p_StrFolderPath">Folder path.</param>
        /// <param name="p_IsSource">If source node then pass as true or false.</param>
        /// <returns>Node detail collection</returns>
        private Dictionary<int, NodeDetails> EnumerateDirectories(string p_StrFolderPath, bool p_IsSource)
        {
            // Entries are keyed by consecutive numbers starting at 1, in the order they are added.
            Dictionary<int, NodeDetails> l_NodeDetails = new Dictionary<int, NodeDetails>();
            int l_NodeId = 1;

            try
            {
                // Only the path root of this value is used, for the comparison below.
                string SystemPath = System.Environment.SystemDirectory;

                DirectoryInfo l_DInfo = new DirectoryInfo(p_StrFolderPath);
                if (l_DInfo.Attributes != FileAttributes.Hidden)
                {
                    // For a destination (p_IsSource false), the folder itself is added first as
                    // entry 1, followed by its subfolders. For a source, only the subfolders are
                    // listed.
                    if (!p_IsSource)
                    {
                        // Both sides are lowercased, so the match ignores case. Example: if the
                        // system directory is C:\Windows\System32, its root is "c:\", so
                        // "C:\Reports" gets type DESTINATION and "D:\Reports" gets SYSTEMFOLDER.
                        if (p_StrFolderPath.ToLower().Contains(Path.GetPathRoot(SystemPath.ToLower())))
                        {
                            // Each entry carries the name, full path, the enum value as a numeric
                            // string, the drive root, and counts of direct subfolders and files.
                            // Counting lists the folder's contents, so an unreadable folder throws
                            // at this point.
                            l_NodeDetails.Add(l_NodeId, new NodeDetails(l_DInfo.Name, l_DInfo.FullName, Convert.ToInt32(TreeViewNodeType.DESTINATION).ToString(), l_DInfo.Root.FullName, l_DInfo.GetDirectories().Count(), l_DInfo.GetFiles().Count()));
                        }
                        else
                        {
                            l_NodeDetails.Add(l_NodeId, new NodeDetails(l_DInfo.Name, l_DInfo.FullName, Convert.ToInt32(TreeViewNodeType.SYSTEMFOLDER).ToString(), l_DInfo.Root.FullName, l_DInfo.GetDirectories().Count(), l_DInfo.GetFiles().Count()));
                        }
                        l_NodeId = l_NodeId + 1;
                    }

                    // Only direct children are listed, and a subfolder carrying the Hidden flag is
                    // skipped.
                    foreach (DirectoryInfo d in l_DInfo.EnumerateDirectories("*", SearchOption.TopDirectoryOnly))
                    {
                        // Each subfolder is tried on its own. If access is denied, the message is
                        // shown and that subfolder is skipped; l_NodeId is not advanced, so the
                        // keys stay gap-free.
                        try
                        {
                            if (!d.Attributes.HasFlag(FileAttributes.Hidden))
                            {

                                l_NodeDetails.Add(l_NodeId, new NodeDetails(d.Name, d.FullName, Convert.ToInt32(TreeViewNodeType.FOLDER).ToString(), d.Root.FullName, d.GetDirectories().Count(), d.GetFiles().Count()));
                                l_NodeId = l_NodeId + 1;
                            }
                        }
                        catch (System.UnauthorizedAccessException ex)
                        {
                            MessageBox.Show(ex.Message);
                        }
                    }
                }
            }

            #region Catch

            catch (Exception ex)
            {
                // Any other error ends the listing. The entries gathered before it are still
                // returned.
                MessageBox.Show(ex.Message, "EnumerateDirectories");
            }

            #endregion

            return l_NodeDetails;
        }

        #endregion

        #region EnumerateList

        /// <summary>
        /// Collects the inventory of the list or folder at the given URL.
        /// </summary>
        /// <param name="l_StrSourceObjectURl">The SharePoint object URL.</param>
        /// <param name="m_CancellationToken">The cancellation token.</param>
        /// <param name="p_TreeViewItem">The tree node to fill.</param>
        private void EnumerateList(string l_StrSourceObjectURl, ref CancellationToken m_CancellationToken, TreeViewItem p_TreeViewItem)
        {

            bool l_IsConnected = true;
            object l_ObjInfoObject = null;
            SPWeb l_SPSourceWeb = null;
            SPList l_SPList = null;

            try
            {
                try
                {
                    if (l_StrSourceObjectURl.EndsWith("/"))
                    {
                        l_StrSourceObjectURl = l_StrSourceObjectURl.TrimEnd(new[] { '/' });
                    }

                    string l_BucketFilePath = string.Empty;
                    l_SPSourceWeb = requestManager.Connect(l_StrSourceObjectURl, ref l_BucketFilePath, null);
                }

                catch (Exception ex)
                {
                    // A connection failure is shown to the user rather than logged, and no
                    // inventory is requested.
                    l_IsConnected = false;
                    MessageBox.Show(ex.Message, "Dockit SharePoint Manager");
                }

                if (l_IsConnected)
                {

                    RemoteObjectType l_Type = RemoteObjectType.Unknown;
                    l_ObjInfoObject = l_SPSourceWeb.GetRemoteObject(l_StrSourceObjectURl, ref l_Type);
                    // Both list and folder URLs resolve to a list, because a folder contributes
                    // its containing list. Any other kind leaves l_SPList null, so nothing is
                    // enumerated.
                    switch (l_Type)
                    {
                        case RemoteObjectType.List:
                            l_SPList = (SPList)l_ObjInfoObject;
                            break;
                        case RemoteObjectType.Folder:
                            SPFolder l_SPSubFolder = (SPFolder)l_ObjInfoObject;
                            l_SPList = l_SPSubFolder.ContainingList;
                            break;
                    }

                    if (l_SPList != null)
                    {
                        // Unlike the SPWeb overload, the handler gets the trimmed object URL and
                        // true, and it is given the list's BaseType before GetInventory runs.
                        InventoryHandler l_InventoryHandler = new InventoryHandler(this, l_SPSourceWeb, l_StrSourceObjectURl, p_TreeViewItem, m_CancellationToken, true);
                        l_InventoryHandler.BaseType = l_SPList.BaseType;
                        l_SPList.GetInventory(l_InventoryHandler, true, true);
                    }
                }
            }

            catch (Exception ex)
            {
                // Errors at this level are written to the log under the labels "ReportOPtions" and
                // "CalculateSize" instead of being shown.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOPtions", "CalculateSize", ex.Message);
            }

        }

        #endregion EnumerateList

        #region CreateTreeNode

        /// <summary>
        /// Creates the TreeView node.
        /// </summary>
        /// <param name="detail">The node details.</param>
        /// <param name="isFirstItem">if set to <c>true</c> [is first item].</param>
        /// <param name="item">The tree view control.</param>
        /// <param name="isWeb">if set to <c>true</c> [is web].</param>
        public void CreateTreeNode(NodeDetails detail, bool isFirstItem, ref TreeViewItem item, [Optional]bool isWeb)
        {

            // ParentNode is reassigned inside the dispatched lambda. Dispatcher.Invoke waits for
            // the lambda to finish, so the value copied back to item at the end already reflects
            // that change.
            TreeViewItem ParentNode = item;

            // The node is built and attached on SourceView's dispatcher at Background priority, so
            // this method can be called from a thread other than the UI thread.
            SourceView.Dispatcher.Invoke((Action)(() =>
                {
                    TreeViewItem treeViewItem = new TreeViewItem();
                    TreeViewItem treeViewItem1 = new TreeViewItem();

                    treeViewItem = GetNode(detail,false);
                    // The NodeDetails is kept in Tag, and SourceView_SelectedItemChanged reads
                    // Type, ID and URL back from it.
                    treeViewItem.Tag = detail;

                    // The first item becomes a root of SourceView: it is expanded, added to the
                    // tree and returned through item. Later calls that pass that item attach their
                    // nodes beneath it.
                    if (isFirstItem)
                    {
                        ParentNode = treeViewItem;
                        treeViewItem.IsExpanded = true;
                        SourceView.Items.Add(treeViewItem);
                    }
                    else
                    {
                        // Web nodes get an empty child item, so the node has items and WPF shows
                        // an expand arrow on it.
                        if (isWeb)
                        {
                            treeViewItem.Items.Add(treeViewItem1);
                        }
                        // Every node after the first goes directly under the item passed in. Nodes
                        // are not nested under each other by this method.
                        ParentNode.Items.Add(treeViewItem);

                        StackPanel header = (StackPanel)ParentNode.Header;
                        string ss = header.ToolTip.ToString();
                    }
                }), System.Windows.Threading.DispatcherPriority.Background);


            item = ParentNode;

        }

        #endregion

        #region TreeViewItem_MouseDoubleClick

        /// <summary>
        /// Fires when the mouse double click event fires on the node of the TreeView control.
        /// </summary>
        /// <param name="sender">object.</param>
        /// <param name="e">MouseButtonEventArgs.</param>
        private void TreeViewItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
        }

        #endregion

        #region TVs_Collapsed
        /// <summary>
        /// Reloads the list inventory for the tree's selected node. It can be raised by the tree
        /// itself or by a context menu item; in both cases the tree's SelectedItem is used, not the
        /// element that raised the event.
        /// </summary>
        private void TVs_Collapsed(object sender, RoutedEventArgs e)
        {
            try
            {
                TreeView TV = null;
                TreeViewItem selectedItem = null;
                StackPanel headerPanel = null;
                string url = string.Empty;

                if (e.Source is TreeView)
                {
                    // Header layout relied on here and below: child 0 is the icon, and children 3
                    // and 4 are buttons. Child 3 is hidden and child 4 is shown while loading.
                    TV = (TreeView)e.Source;
                    if (TV.SelectedItem != null)
                    {
                        selectedItem = (TreeViewItem)TV.SelectedItem;
                        headerPanel = (StackPanel)selectedItem.Header;
                        url = headerPanel.ToolTip.ToString();

                        headerPanel.Children[3].Visibility = System.Windows.Visibility.Hidden;
                        headerPanel.Children[4].Visibility = System.Windows.Visibility.Visible;

                    }
                }
                else
                {
                    // Context menu path: the MenuItem's parent ContextMenu has the TreeView as its
                    // PlacementTarget. Any other shape produces a null and the exception lands in
                    // the catch.
                    selectedItem = (((e.Source as MenuItem).Parent as ContextMenu).PlacementTarget as TreeView).SelectedItem as TreeViewItem;
                    if (selectedItem != null)
                    {
                        headerPanel = (StackPanel)selectedItem.Header;
                        url = headerPanel.ToolTip.ToString();
                        headerPanel.Children[3].Visibility = System.Windows.Visibility.Hidden;
                        headerPanel.Children[4].Visibility = System.Windows.Visibility.Visible;
                        // The header's Parent is its TreeViewItem. The loop climbs to the
                        // top-level item, whose Parent is the TreeView; the TreeView is needed for
                        // the name check below.
                        TreeViewItem lastItem = (TreeViewItem)headerPanel.Parent;
                        while (lastItem.Parent is TreeViewItem)
                        {
                            lastItem = (TreeViewItem)lastItem.Parent;
                        }
                        TV = (TreeView)lastItem.Parent;

                    }
                }

                if (selectedItem != null)
                {
                    // The icon at child 0 is swapped for a spinner while loading. The continuation
                    // puts an image back at the same index.
                    headerPanel.Children.RemoveAt(0);
                    CircularProgressBar l_CircularProgressBar = new CircularProgressBar();
                    headerPanel.Children.Insert(0, l_CircularProgressBar);

                    // This token source is local and separate from the cancellationTokenSource
                    // field that CancelSiteCollection_Click cancels. It stays reachable through
                    // headerPanel.Tag.
                    var cancellationTokenSource = new CancellationTokenSource();
                    var ct = cancellationTokenSource.Token;
                    headerPanel.Tag = cancellationTokenSource;
                    Task l_Task = null;
                    // A load starts only for a tree whose name contains "SourceView".
                    if (TV.Name.Contains("SourceView"))
                    {
                        // ct is a captured local, so it can be passed by ref into EnumerateList
                        // from inside the lambda. The task is also started with ct, so if the
                        // token is cancelled before the task starts, EnumerateList never runs.
                        l_Task = Task.Factory.StartNew(() => EnumerateList(url, ref ct, selectedItem), ct);
                    }

                    if (l_Task != null)
                    {
                        // The continuation has no OnlyOn option, so it restores the header whether
                        // the task finished, faulted or was cancelled. It is scheduled on the
                        // caller's synchronization context, which is the UI thread for this routed
                        // event, and it still goes through Dispatcher.Invoke.
                        l_Task.ContinueWith((x) =>
                        {
                            SourceView.Dispatcher.Invoke((Action)(() =>
                            {
                                StackPanel header = selectedItem.Header as StackPanel;
                                int index = 0;

                                // header.Uid holds the icon index. If Uid is not a number,
                                // TryParse leaves index at 0 and GetImageNode(0) supplies the
                                // image.
                                int.TryParse(header.Uid, out index);

                                headerPanel.Children.RemoveAt(0);
                                Image l_Image = new Image();
                                l_Image.Source = GetImageNode(index);
                                headerPanel.Children.Insert(0, l_Image);

                                // The buttons are reset to their pre-load state: child 3 is shown
                                // and child 4 hidden, both with transparent backgrounds.
                                Button Cbox = (Button)header.Children[3];
                                Cbox.Background = Brushes.Transparent;
                                Cbox.Visibility = Visibility.Visible;
                                Button LockBtn = (Button)header.Children[4];
                                LockBtn.Background = Brushes.Transparent;
                                LockBtn.Visibility = Visibility.Hidden;
                            }), System.Windows.Threading.DispatcherPriority.Background);
                        }, CancellationToken.None, TaskContinuationOptions.LongRunning, TaskScheduler.FromCurrentSynchronizationContext());
                    }
                }
                else
                {
                    if (headerPanel != null)
                    {
                        headerPanel.Children[4].Visibility = System.Windows.Visibility.Hidden;
                        headerPanel.Children[3].Visibility = System.Windows.Visibility.Visible;
                    }
                    if (selectedItem != null && selectedItem.HasItems && selectedItem.Items.Count == 1)
                    {
                        TreeViewItem node = selectedItem.Items[0] as TreeViewItem;
                        StackPanel panel = node.Header as StackPanel;
                        if (panel == null)
                        {
                            selectedItem.Items.RemoveAt(0);
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Volume");
            }
        }
        #endregion

        #region SourceView_SelectedItemChanged
        /// <summary>
        /// Turns the newly selected tree node into source scope settings on taskSettings. It also
        /// swaps the scope panels when the node is a web or a list.
        /// </summary>
        private void SourceView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<Object> e)
        {
            try
            {
                TreeViewItem newSelectItem = e.NewValue as TreeViewItem;
                TreeViewItem parentItem = null;
                StackPanel newPanel = null;
                string url = string.Empty, id = String.Empty, Parentid = "";

                if (newSelectItem != null)
                {
                    parentItem = newSelectItem.Parent as TreeViewItem;
                }
                // Parentid is the parent node's ID in lowercase. A top-level node has no
                // TreeViewItem parent, so for it Parentid stays "".
                if (parentItem != null)
                {
                    NodeDetails l_ParentNodeData = parentItem.Tag as NodeDetails;
                    Parentid = l_ParentNodeData.ID.ToLowerInvariant();
                }
                if (newSelectItem != null)
                {
                    newPanel = (StackPanel)newSelectItem.Header;
                    url = newPanel.ToolTip.ToString();
                    NodeDetails l_NodeData = newSelectItem.Tag as NodeDetails;
                    // The node type is stored as a numeric string and converted here to compare
                    // against TreeViewNodeType.
                    int l_IntNodeType = Convert.ToInt32(l_NodeData.Type);

                    if (l_IntNodeType == (int)TreeViewNodeType.WEB)
                    {
                        // Web nodes get scope 2 and their own ID as WebId. The URL comes from the
                        // header tooltip, while the text box shows NodeDetails.URL, so the two can
                        // differ.
                        taskSettings.SourceSite.Scope = 2;
                        taskSettings.SourceSite.WebId = l_NodeData.ID.ToLowerInvariant();
                        taskSettings.jobType = "SnapShot-Web";
                        taskSettings.SourceSite.URL = url;
                        txtBrowseCurrentSiteCollectionURL.Text = l_NodeData.URL;
                        id = "Site";
                    }
                    else if (l_IntNodeType == (int)TreeViewNodeType.FOLDER)

                    {
                        // Folder nodes leave id empty, so taskSettings and the panels keep
                        // whatever the previous selection set.
                        id = "";
                    }
                    else
                    {
                        // Every other node type is treated as a list: scope 3, WebId taken from
                        // the parent node, and ListId from this node. Only RECYCLE_BIN nodes get
                        // the recycle bin list type; all others become DOCLIB_LIST.
                        txtBrowseCurrentSiteCollectionURL.Text = l_NodeData.URL;
                        taskSettings.SourceSite.Scope = 3;
                        taskSettings.SourceSite.WebId = Parentid;
                        taskSettings.SourceSite.URL = url;
                        taskSettings.SourceSite.ListId = l_NodeData.ID.ToLowerInvariant();
                        if (l_IntNodeType == (int)TreeViewNodeType.RECYCLE_BIN)
                        {
                            taskSettings.SourceSite.ListType = ListType.RECYCLEBIN;
                        }
                        else
                        {
                            taskSettings.SourceSite.ListType = ListType.DOCLIB_LIST;
                        }

                        taskSettings.jobType = "SnapShot-List";
                        id = "List";
                    }
                    if (id != "")
                    {
                        // For the snapshot report, the panel is cleared and a new SnapShotSettings
                        // is built for "Site" or "List" on each selection, so choices made in the
                        // previous instance are not carried over.
                        if (selectedReportName == "SharePoint Snapshot")
                        {
                            borderForScopeControls.Visibility = System.Windows.Visibility.Hidden;
                            scopeSnapShotPanelLstExpndr.Children.Clear();
                            SnapShotSettings UGrid = new SnapShotSettings(id);
                            scopeSnapShotPanelLstExpndr.Children.Insert(0, UGrid);
                            scopeSnapShotPanelLstExpndr.Visibility = Visibility.Visible;
                        }
                        else
                        {
                            borderForScopeControls.Visibility = System.Windows.Visibility.Visible;
                            scopeSnapShotPanelLstExpndr.Visibility = Visibility.Hidden;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "SourceView_SelectedItemChanged", ex.Message);
            }
        }
        #endregion

        #region CancelSiteCollection_Click
        private void CancelSiteCollection_Click(object sender, RoutedEventArgs e)
        {
            // Cancels the field's token source if one has been set. Cancellation is cooperative,
            // so work holding its token stops only when that work checks the token.
            if (cancellationTokenSource != null)
            {
                cancellationTokenSource.Cancel();
            }
        }
        #endregion CancelSiteCollection_Click

        #region ButtonConnect_Click

        /// <summary>
        /// Connects to the selected site collection.
        /// </summary>
        /// <param name="sender">The button event source.</param>
        /// <param name="e">The button event details.</param>
        private void ButtonConnect_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                urlErrorPanel.Visibility = System.Windows.Visibility.Hidden;
                // The dialog is modal, so SelectedDockitDocURL is read only after it closes.
                // Connect runs only when that URL is non-empty, after the URL is stored in both
                // Text and Tag.
                BrowseDialogForPublish l_BrowseDialog = new BrowseDialogForPublish(this, BrowseType.BrowseForReportOptions);
                l_BrowseDialog.Owner = this.window;
                l_BrowseDialog.Activate();
                l_BrowseDialog.ShowDialog();
                if (SelectedDockitDocURL != "")
                {
                    txtBrowseCurrentSiteCollectionURL.Text = SelectedDockitDocURL;
                    txtBrowseCurrentSiteCollectionURL.Tag = SelectedDockitDocURL;
                    Connect();
                }
            }

            #region Catch
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "ButtonConnect_Click", ex.Message);
            }

            #endregion
        }

        #endregion

        #region SiteExpander_Expanded
        private void SiteExpander_Expanded(object sender, RoutedEventArgs e)
        {
            try
            {
                // The guard avoids an index error on a grid with fewer than three rows. Star
                // heights split the free space in proportion: expanded gives row 1 82% and row 2
                // 18%.
                if (groupBoxWhatComponent.RowDefinitions.Count > 2)
                {
                    groupBoxWhatComponent.RowDefinitions[1].Height = new GridLength(82, GridUnitType.Star);
                    groupBoxWhatComponent.RowDefinitions[2].Height = new GridLength(18, GridUnitType.Star);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "SiteExpander_Expanded", ex.Message);
            }
        }

        #endregion

        #region SiteExpander_Collapsed
        private void SiteExpander_Collapsed(object sender, RoutedEventArgs e)
        {
            try
            {
                if (groupBoxWhatComponent.RowDefinitions.Count > 2)
                {
                    // Collapsing reverses the split, giving row 1 18% and row 2 82% of the free
                    // space.
                    groupBoxWhatComponent.RowDefinitions[1].Height = new GridLength(18, GridUnitType.Star);
                    groupBoxWhatComponent.RowDefinitions[2].Height = new GridLength(82, GridUnitType.Star);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "SiteExpander_Collapsed", ex.Message);
            }
        }
        #endregion

        #region SelectColumn_SelectionChanged
        private void SelectColumn_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }

        #endregion

        #region CheckBox_Checked
        /// <summary>
        /// Fires when the check box is checked.
        /// </summary>
        /// <param name="sender">The chek box which got checked</param>
        /// <param name="e">The event argument to get the data related to check box checked.</param>
        private void CheckBox_Checked(object sender, RoutedEventArgs e)
        {
            try
            {
                CheckBox CBox = sender as CheckBox;
                // Walks up the item template: the CheckBox's templated parent is a
                // ContentPresenter, its parent is a Border, and the Border's templated parent is
                // the ListBoxItem. A different template yields null, and the exception is logged.
                ContentPresenter CP = CBox.TemplatedParent as System.Windows.Controls.ContentPresenter;
                Border b = CP.Parent as System.Windows.Controls.Border;
                ListBoxItem PItem = b.TemplatedParent as ListBoxItem;
                // Selecting and focusing the row keeps the list's selection on the row whose box
                // was clicked.
                PItem.IsSelected = true;
                PItem.Focus();
                SelectedUser l_UserData = new SelectedUser();
                // The user name comes from the CheckBox Tag. An entry is added on every Checked
                // event, with no check for duplicates.
                l_UserData.Name = CBox.Tag.ToString();
                selectedEffectivePermsSites.Add(l_UserData);
                // The source is set again and refreshed so that the list shows the change to
                // selectedEffectivePermsSites.
                SelectedUsersList.ItemsSource = selectedEffectivePermsSites;
                SelectedUsersList.Items.Refresh();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "CheckBox_Checked", ex.Message);
            }
        }
        #endregion

        #region chkBoxUsers_Unchecked

        /// <summary>
        /// Fires when the check box is unchecked.
        /// </summary>
        /// <param name="sender">The checkbox which got unchecked.</param>
        /// <param name="e">The event argument to get the data related to check unchecked.</param>
        private void CheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            try
            {
                CheckBox CBox = sender as CheckBox;
                ContentPresenter CP = CBox.TemplatedParent as System.Windows.Controls.ContentPresenter;
                Border b = CP.Parent as System.Windows.Controls.Border;
                ListBoxItem PItem = b.TemplatedParent as ListBoxItem;
                PItem.IsSelected = true;
                PItem.Focus();
                // Only the first entry whose Name matches the Tag is removed.
                SelectedUser l_UserData = selectedEffectivePermsSites.Where(m => m.Name == CBox.Tag.ToString()).FirstOrDefault();
                selectedEffectivePermsSites.Remove(l_UserData);
                SelectedUsersList.ItemsSource = selectedEffectivePermsSites;
                SelectedUsersList.Items.Refresh();
            }

            #region Catch

            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "chkBoxUsers_Unchecked", ex.Message);
            }
            #endregion
        }

        #endregion

        #region AllUserOpt_Checked
        private void AllUserOpt_Checked(object sender, RoutedEventArgs e)
        {
            try
            {
                // Both radio buttons share this handler. If neither is checked, visibility is left
                // unchanged.
                if (rboAllUsers.IsChecked == true)
                {
                    labelSelectedUserName.Visibility = System.Windows.Visibility.Hidden;
                    UsersListBox.Visibility = System.Windows.Visibility.Hidden;
                }
                else if (rboSelectedUsers.IsChecked == true)
                {
                    labelSelectedUserName.Visibility = System.Windows.Visibility.Visible;
                    UsersListBox.Visibility = System.Windows.Visibility.Visible;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "AllUserOpt_Checked", ex.Message);
            }
        }
        #endregion

        #region SiteScope_Checked

        /// <summary>
        /// Sites the scope_ checked.
        /// </summary>
        /// <param name="sender">The site collection radio button which got checked.</param>
        /// <param name="e">The event argument to get the event related information.</param>
        private void SiteScope_Checked(object sender, RoutedEventArgs e)
        {
            try
            {
                // && binds tighter than ||, so the radioButtonScopeWeb check applies only to the
                // reportWithScopeWithoutInvitedOptions test.
                if (scopeReportsWhichHaveOnlyApplications.Contains(selectedReportName) || reportWithScopeWithoutInvitedOptions.Contains(selectedReportName) && radioButtonScopeWeb.IsChecked == true)
                {
                    txtBrowseCurrentSiteCollectionURL.IsEnabled = false;
                    brsDlg.Visibility = System.Windows.Visibility.Hidden;
                }
                else
                {
                    txtBrowseCurrentSiteCollectionURL.IsEnabled = true;
                    brsDlg.Visibility = System.Windows.Visibility.Visible;
                }
                // For reports with item scope, the current-web option disables the list selection
                // grid and any other option enables it. For other reports, the grid is left as it
                // is.
                if (reportWithScopeWithItems.Contains(selectedReportName))
                {
                    if (radioButtonScopeCurrentWeb.IsChecked == true)
                    {
                        gridListSelection.IsEnabled = false;
                    }
                    else
                    {
                        gridListSelection.IsEnabled = true;
                    }
                }
                // This block runs after the one above and sets the watermark visibility again, so
                // it decides the final visibility. txtBrowseCurrentSiteCollectionURL is only ever disabled here,
                // never re-enabled.
                if ((scopeReportsWhichHaveOnlySites.Contains(selectedReportName) && radioButtonScopeWeb.IsChecked == true)
                    || (reportWithScopeWithItems.Contains(selectedReportName) && radioButtonScopeWebWithItems.IsChecked == true)
                    || reportWithScopeWithoutInvitedOptions.Contains(selectedReportName))
                {
                    brsDlg.Visibility = System.Windows.Visibility.Hidden;
                    txtBrowseCurrentSiteCollectionURL.IsEnabled = false;
                }
                else
                {
                    brsDlg.Visibility = System.Windows.Visibility.Visible;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "SiteScope_Checked", ex.Message);
            }
        }
        #endregion

        #region ReportType_SelectionChanged
        private void ReportType_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }
        #endregion

        #region CancelCalculateSize_Click
        private void CancelCalculateSize_Click(object sender, RoutedEventArgs e)
        {
        }
        #endregion

        #region BrowseButton_Click

        /// <summary>
        /// Lets the user pick the folder where reports are stored.
        /// </summary>
        /// <param name="sender">The button event source.</param>
        /// <param name="e">The button event details.</param>
        private void BrowseButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ErrorMsgForStorageReportPath.Visibility = System.Windows.Visibility.Hidden;
                // The WinForms dialog's result is ignored. SelectedPath is not preset here, so
                // cancelling leaves it empty and the box falls back to the default export folder.
                System.Windows.Forms.FolderBrowserDialog folderPath = new System.Windows.Forms.FolderBrowserDialog();
                folderPath.ShowDialog();
                if (folderPath.SelectedPath != "")
                {
                    txtBoxSaveAsExcel.Text = folderPath.SelectedPath;
                }
                else
                {
                    txtBoxSaveAsExcel.Text = TaskManagerBase.ExportFolderPath;    //Default StoragePath
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "btBrowse_Click", ex.Message);
            }
        }

        #endregion

        #region exportTimeStamp_Checked

        /// <summary>
        /// Fires when the event is checked.
        /// </summary>
        /// <param name="sender">The TimeStamp checked event.</param>
        /// <param name="e">The event to be triggered when checkbox is checked.</param>
        private void exportTimeStamp_Checked(object sender, RoutedEventArgs e)
        {
        }

        #endregion

        #region exportTimeStamp_Unchecked

        /// <summary>
        /// Fires when the TimeStamp event is unchecked.
        /// </summary>
        /// <param name="sender">The checkbox which got unchecked.</param>
        /// <param name="e">The event to be triggered when checkbox is unchecked.</param>
        private void exportTimeStamp_Unchecked(object sender, RoutedEventArgs e)
        {
            try
            {
                // Unchecking restores the plain exportFileName in the name box.
                txtBoxHtmlExcelCSVName.Text = exportFileName;
            }

            #region Catch
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "exportTimeStamp_Unchecked", ex.Message);
            }
            #endregion
        }
        #endregion

        #region SelectUsers_Click
        private void SelectUsers_Click(object sender, RoutedEventArgs e)
        {
        }
        #endregion

        #region btnCheckName_Click
        private void btnCheckName_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // When CreateInstance returns null, the mail server settings dialog is shown
                // modally over the main window.
                ExportSettings l_Settings = ExportSettings.CreateInstance(false);
                if (l_Settings == null)
                {
                    Home l_HomeWindow = System.Windows.Application.Current.MainWindow as Home;
                    MailServerSettings l_MailSettings = new MailServerSettings();
                    l_MailSettings.Owner = l_HomeWindow;
                    l_MailSettings.Activate();
                    l_MailSettings.ShowDialog();
                }

                // l_Settings keeps its value from before the dialog, so display names are resolved
                // only when settings already existed at the time of the click.
                if (l_Settings != null)
                {
                    sendMail.GetDisplayNames(ref txtToAddress);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "btnCheckName_Click", ex.Message);
            }
        }
        #endregion

        #region FileExportSettings_Checked
        private void FileExportSettings_Checked(object sender, RoutedEventArgs e)
        {
            groupBoxFileShare.IsEnabled = true;
        }
        #endregion

        #region FileExportSettings_Unchecked
        private void FileExportSettings_Unchecked(object sender, RoutedEventArgs e)
        {
            groupBoxFileShare.IsEnabled = false;
        }
        #endregion

        #region EmailCheckBox_Checked
        private void EmailCheckBox_Checked(object sender, RoutedEventArgs e)
        {
            try
            {
                // If no settings are returned, the mail settings dialog opens, and this
                // constructor is given the page.
                ExportSettings l_Settings = ExportSettings.CreateInstance(false);
                if (l_Settings == null)
                {
                    Home l_HomeWindow = System.Windows.Application.Current.MainWindow as Home;
                    MailServerSettings l_MailSettings = new MailServerSettings(this);
                    l_MailSettings.Owner = l_HomeWindow;
                    l_MailSettings.Activate();
                    l_MailSettings.ShowDialog();
                }

                // Settings are read again after the dialog, so settings saved in it enable the
                // address box at once. If they are still null, the box keeps its current state.
                ExportSettings l_SavedSettings = ExportSettings.CreateInstance(false);
                if (l_SavedSettings != null)
                {
                    txtToAddress.IsEnabled = true;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "EmailCheckBox_Checked", ex.Message);
            }
        }
        #endregion

        #region EmailCheckBox_Unchecked
        private void EmailCheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            txtToAddress.IsEnabled = false;
        }
        #endregion

        #region PShellCheckBox_Checked
        private void PShellCheckBox_Checked(object sender, RoutedEventArgs e)
        {
        }
        #endregion

        #region PShellCheckBox_Unchecked
        private void PShellCheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
        }
        #endregion

        #region AzureCheckBox_Checked
        private void AzureCheckBox_Checked(object sender, RoutedEventArgs e)
        {
            URLButton.IsEnabled = true;
        }
        #endregion

        #region AzureCheckBox_Unchecked
        private void AzureCheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            URLButton.IsEnabled = false;
        }
        #endregion

        #region URLButton_Click
        private void URLButton_Click(object sender, RoutedEventArgs e)
        {

            try
            {
                // Opens the browse dialog in publish mode.
                BrowseDialogForPublish l_BrowseDialog = new BrowseDialogForPublish(this, true, BrowseType.BrowseForPublish);
                l_BrowseDialog.Owner = this.window;
                l_BrowseDialog.Activate();
                l_BrowseDialog.ShowDialog();
                if (SelectedDockitDocURL != "")
                {
                    txtPublishPath.Text = SelectedDockitDocURL;
                }
                // The text box is updated only for a non-empty selection, but the Tag always
                // receives SelectedDockitDocURL, even when it is empty.
                txtPublishPath.Tag = SelectedDockitDocURL;
                l_BrowseDialog.BrowseOjectActive = false;
            }

            #region Catch
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "btnUrlBrowse_Click", ex.Message);
            }

            #endregion
        }
        #endregion

        #region ExportSettings_Checked
        private void ExportSettings_Checked(object sender, RoutedEventArgs e)
        {
            // Turning export on ticks the Excel output and relabels the generate button "Save".
            checkBoxCreateExcel.IsChecked = true;
            btnGenerate.Content = "Save";
        }
        #endregion

        #region ExportSettings_Unchecked
        private void ExportSettings_Unchecked(object sender, RoutedEventArgs e)
        {
            // Turning export off clears the Excel, mail and SharePoint outputs, relabels the
            // button "Proceed" and hides the progress panel.
            checkBoxCreateExcel.IsChecked = false;
            chkMail.IsChecked = false;
            checkBoxToSharePoint.IsChecked = false;
            btnGenerate.Content = "Proceed";
            progressPanel.Visibility = System.Windows.Visibility.Hidden;
        }
        #endregion

        #region ADScopeForSiteColl_Checked
        private void ADScopeForSiteColl_Checked(object sender, RoutedEventArgs e)
        {
            try
            {
                // The connected-web-application option disables the URL box and the browse button.
                // Any other option enables both again.
                if (radioButtonDomainScopeConnectedWebApplication.IsChecked == true)
                {
                    txtBrowseCurrentSiteCollectionURL.IsEnabled = false;
                    brsDlg.IsEnabled = false;
                }
                else
                {
                    txtBrowseCurrentSiteCollectionURL.IsEnabled = true;
                    brsDlg.IsEnabled = true;


                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "ADScopeForSiteColl_Checked", ex.Message);
            }
        }
        #endregion

        #region UserComboBox_KeyDown
        private void UserComboBox_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            try
            {
                e.Key.ToString();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "UserComboBox_KeyDown", ex.Message);
            }
        }
        #endregion
    }
}
