/*
 * Builds and refreshes a lazily loaded site tree for the report options page, and connects to the
 * source site. A connect reads the URL box, clears the record of loaded node URLs and runs
 * LoadSite on a pool thread; LoadSite records site details and fills the user list for the chosen
 * report. Expanding or refreshing a node swaps its header icon for a progress bar and shows a
 * cancel button. It then starts a background load: site nodes (header Uid "1") connect and run
 * EnumerateWeb, while other nodes call GetSourceObject and hand the result to AddNodes on the UI
 * thread. Each load's CancellationTokenSource goes into the cancellationTokenSource field and the
 * header panel's Tag, where OnCancelClick finds it; header panels are read by position (icon 0,
 * name 1, refresh 3, cancel 4) with the node URL in ToolTip.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.SharePoint.Remoting.Schema;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Properties;
using Pelvera.SPInsight.UserControls;
using Pelvera.Windows.Application.Logging;

using ListType = Pelvera.SPInsight.UserControls.ListType;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ReportOptions.xaml
    /// </summary>
    public partial class ReportOptions : Page, IComponentConnector, IStyleConnector
    {
        /// <summary>
        /// Reloads one tree node on request, from either its refresh button or a context-menu item.
        /// It finds the node's header panel, shows the loading state, and starts a background load
        /// tied to a new token source. When the load ends, the header's icon and buttons are put
        /// back.
        /// </summary>
        private void Tree_Expanded(object sender, RoutedEventArgs e)
        {
            StackPanel currentItem;

            TextBlock textBlock;

            TreeViewItem item;

            TreeViewItem tvi;

            TreeView tree;

            CircularProgressBar waitProgressBar;

            Task<Dictionary<int, NodeDetails>> loadSubWeb;

            Action action;

            Func<Dictionary<int, NodeDetails>> func;

            Action<Task<Dictionary<int, NodeDetails>>> t = null;

            Button refreshButton = null;
            // From a context menu, the menu's PlacementTarget is the TreeViewItem itself, and its
            // header panel holds the refresh button at index 3.
            MenuItem menuItem = e.Source as MenuItem;

            if (menuItem != null)
            {
                currentItem = ((menuItem.Parent as ContextMenu).PlacementTarget as TreeViewItem).Header as StackPanel;
                refreshButton = currentItem.Children[3] as Button;
            }
            else
            {
                // Otherwise the refresh button raised the event directly, and its parent is the
                // header panel.
                refreshButton = (Button)e.Source;
            }

            StackPanel headerPanel = (StackPanel)refreshButton.Parent;
            headerPanel.Children[3].Visibility = Visibility.Visible;

            // The header's ToolTip carries the node URL that the load connects to or passes to
            // GetSourceObject.
            string url = headerPanel.ToolTip.ToString();
            textBlock = (TextBlock)headerPanel.Children[1];
            string text = textBlock.Text;
            TreeViewItem item2 = (TreeViewItem)headerPanel.Parent;
            item = item2;
            TreeViewItem treeViewItem = (TreeViewItem)headerPanel.Parent;
            tvi = treeViewItem;
            // Walks up through nested TreeViewItems to the top-level one, whose parent is the
            // TreeView; the tree's Name then decides whether a load starts at all.
            while (tvi.Parent is TreeViewItem)
            {
                tvi = (TreeViewItem)tvi.Parent;
            }
            tree = (TreeView)tvi.Parent;
            if (item != null)
            {
                action = null;
                func = null;
                {
                    // RemoveAt(0) followed by Insert(0) keeps the name, refresh and cancel
                    // controls at indexes 1, 3 and 4, which every later index lookup on this panel
                    // relies on.
                    headerPanel.Children.RemoveAt(0);
                    waitProgressBar = new CircularProgressBar();
                    headerPanel.Children.Insert(0, waitProgressBar);
                    refreshButton.Visibility = System.Windows.Visibility.Collapsed;

                    Button cancelButton = (Button)headerPanel.Children[4];
                    cancelButton.Visibility = System.Windows.Visibility.Visible;

                    // A new token source for each load; the field then points at the latest load,
                    // while the one placed in this panel's Tag stays tied to this node.
                    cancellationTokenSource = new CancellationTokenSource();
                    CancellationToken token = cancellationTokenSource.Token;

                    loadSubWeb = null;
                    SPWeb web = null;
                    bool isSiteConnected = true;

                    // OnCancelClick reads this Tag from the cancel button's parent panel to cancel
                    // this node's load.
                    headerPanel.Tag = cancellationTokenSource;

                    // Only a tree whose Name contains "SourceView" starts a load here.
                    if (tree.Name.Contains("SourceView"))
                    {
                        if (isSiteConnected)
                        {
                            // Clearing removes the placeholder child and any earlier results, so
                            // the reload replaces the children rather than adding to them.
                            item.Items.Clear();

                            // Uid "1" selects loading by connecting to the URL as a web; any other
                            // Uid loads through GetSourceObject.
                            if (headerPanel.Uid == "1")
                            {
                                TaskFactory factory = Task.Factory;
                                Action action2 = action ?? (Action)delegate
                                {
                                    string empty;
                                    Action action3 = null;
                                    try
                                    {
                                        // TrimEnd strips every trailing slash and UrlDecode turns
                                        // escapes into characters, so "/sites/a%20b//" is
                                        // connected as "/sites/a b".
                                        if (url.EndsWith("/"))
                                        {
                                            url = url.TrimEnd('/');
                                        }
                                        url = HttpUtility.UrlDecode(url);
                                        empty = string.Empty;
                                        // This runs on a pool thread. A failed connection is
                                        // reported from here, and the restore step below runs
                                        // whether or not the connect succeeded.
                                        web = requestManager.Connect(url, ref empty, null);
                                    }
                                    catch (Exception ex4)
                                    {
                                        isSiteConnected = false;
                                        MessageBox.Show(ex4.Message, "Dockit SharePoint Manager");
                                    }

                                    {
                                        if (isSiteConnected)
                                        {
                                            // EnumerateWeb fills item as inventory arrives, using
                                            // the same token that this node's cancel button
                                            // signals.
                                            EnumerateWeb(web, IsSubSite: true, ref token, item);
                                        }
                                        // This code runs on a pool thread, so the header restore
                                        // is marshalled to the UI thread; Invoke blocks the worker
                                        // until it has run.
                                        Dispatcher dispatcher = Dispatcher;
                                        Action action4 = action3 ?? (Action)delegate
                                        {
                                            TreeViewItem treeViewItem4 = item.Header as TreeViewItem;
                                            string listTitle2 = item.Header as string;
                                            int result2 = 0;
                                            // The Uid is parsed back to the node's type to pick
                                            // its icon; TryParse leaves 0 when the Uid is not a
                                            // number.
                                            int.TryParse(headerPanel.Uid, out result2);
                                            headerPanel.Children.RemoveAt(0);
                                            Image newChild = new Image
                                            {
                                                Source = GetImageNode(result2)
                                            };
                                            headerPanel.Children.Insert(0, newChild);
                                            // The buttons are read again from the panel after the
                                            // icon swap; showing refresh and hiding cancel returns
                                            // the node to its idle state.
                                            refreshButton = (Button)headerPanel.Children[3];
                                            refreshButton.Visibility = System.Windows.Visibility.Visible;
                                            cancelButton = (Button)headerPanel.Children[4];
                                            cancelButton.Visibility = System.Windows.Visibility.Collapsed;
                                        };
                                        dispatcher.Invoke(action4, DispatcherPriority.Background);
                                    }
                                };
                                // Passing the token to StartNew means a cancel before the task
                                // begins skips the whole delegate, header restore included.
                                factory.StartNew(action2, token);
                            }
                            else
                            {
                                TaskFactory<Dictionary<int, NodeDetails>> factory2 = Task<Dictionary<int, NodeDetails>>.Factory;
                                // The lambda captures url, item and token; token is a local, so it
                                // can be handed to GetSourceObject by ref.
                                func = (func ?? (Func<Dictionary<int, NodeDetails>>)(() => GetSourceObject(url, item, ref token, web)));
                                loadSubWeb = factory2.StartNew(func, token);
                            }
                        }
                    }
                }

                // This is only true when a load was started for a non-site node, and its results
                // are then attached through AddNodes.
                if (loadSubWeb != null)
                {
                    item.Items.Clear();
                    Task<Dictionary<int, NodeDetails>> task = loadSubWeb;
                    t = (t ?? ((Task<Dictionary<int, NodeDetails>> x) =>
                    {
                        try
                        {
                            // x.Result rethrows a failed or cancelled load as an
                            // AggregateException, which is shown instead of adding nodes.
                            this.AddNodes(x.Result, ref item);
                        }
                        catch (AggregateException ex)
                        {
                            MessageBox.Show(ex.Message);
                        }
                    }));
                    // FromCurrentSynchronizationContext is taken here on the UI thread, so
                    // AddNodes runs there and can change the tree; CancellationToken.None lets the
                    // continuation run even after the load was cancelled.
                    task.ContinueWith(t, System.Threading.CancellationToken.None, TaskContinuationOptions.LongRunning, TaskScheduler.FromCurrentSynchronizationContext());
                    return;
                }
            }
            else
            {
                // Without a node to load, the buttons go straight back to idle.
                refreshButton.Visibility = System.Windows.Visibility.Visible;
                headerPanel.Children[4].Visibility = System.Windows.Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Runs on the UI thread as the continuation of a node load. It turns each entry of result
        /// into a child node and then puts the node's type icon back in place of the progress bar.
        /// It also shows refresh and hides cancel, undoing the loading state set by Tree_Expanded
        /// or OnExpand.
        /// </summary>
        private void AddNodes(Dictionary<int, NodeDetails> result, ref TreeViewItem item)
        {
            try
            {
                // An empty result keeps the current children; both callers clear them before the
                // load, so such a node ends with none.
                if (result.Count > 0)
                {
                    item.Items.Clear();
                }
                foreach (KeyValuePair<int, NodeDetails> item2 in result)
                {
                    TreeViewItem treeViewItem = new TreeViewItem();
                    TreeViewItem newChild = new TreeViewItem();
                    // GetNode builds the child's header from its NodeDetails, and Tag keeps those
                    // details for later use of the node.
                    treeViewItem = GetNode(item2.Value, false);
                    // The empty child gives the new node an expander arrow; OnExpand later removes
                    // it when its header is not a StackPanel.
                    treeViewItem.Items.Add(newChild);
                    treeViewItem.Tag = item2.Value;
                    item.Items.Add(treeViewItem);
                }

                // The item's header panel is laid out as in Tree_Expanded, so the icon is at 0 and
                // the buttons at 3 and 4.
                StackPanel headerPanel = (StackPanel)item.Header;
                headerPanel.Children.RemoveAt(0);
                Image image = new Image();
                int nodeType = 0;
                int.TryParse(headerPanel.Uid, out nodeType);
                string toolTip = headerPanel.ToolTip.ToString();
                image.Source = GetImageNode(nodeType);
                headerPanel.Children.Insert(0, image);
                Button button = (Button)headerPanel.Children[3];
                button.Visibility = System.Windows.Visibility.Visible;
                button = (Button)headerPanel.Children[4];
                button.Visibility = System.Windows.Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                // Any failure, such as a null result or a header laid out differently, is shown
                // with the caption "AddNode", and no further nodes are added.
                MessageBox.Show(ex.Message, "AddNode");
            }
        }

        /// <summary>
        /// Cancels the load started from this button's node by signalling the token source stored
        /// in the header panel's Tag. Cancel only sets the token, and running work stops where it
        /// checks it.
        /// </summary>
        private void OnCancelClick(object sender, RoutedEventArgs e)
        {
            try
            {
                Button button = (Button)e.Source;
                StackPanel stackPanel = (StackPanel)(button.Parent as StackPanel);
                // A missing Tag casts to null and is skipped; a Tag of another type makes the cast
                // throw, and the failure is logged rather than shown.
                CancellationTokenSource cancelationTokenSource = (CancellationTokenSource)stackPanel.Tag;
                if (cancelationTokenSource != null)
                {
                    cancelationTokenSource.Cancel();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "OnCancelClick", ex.Message);
            }
        }

        private void ConnectSourceSite(NetworkCredential credential)
        {
            try
            {
                try
                {
                    // Clearing loadedUrls makes OnExpand load every node again under the new
                    // connection.
                    this.loadedUrls.Clear();
                    string url = this.txtBrowseCurrentSiteCollectionURL.Text.Trim();
                    // A new token source replaces the field's previous one; its token is captured
                    // for LoadSite.
                    this.cancellationTokenSource = new CancellationTokenSource();
                    CancellationToken token = this.cancellationTokenSource.Token;

                    if (!string.IsNullOrEmpty(url))
                    {
                        // LoadSite connects and fills the user list on a pool thread, so the UI
                        // stays responsive during the connect.
                        Task<Dictionary<int, NodeDetails>> task = Task<Dictionary<int, NodeDetails>>.Factory.StartNew(() => LoadSite(url, ref token, credential), token);

                        if (task != null)
                        {
                            // The continuation is queued on the UI thread; LoadSite catches its
                            // own exceptions and returns null.
                            task.ContinueWith(
                                new System.Action<Task<Dictionary<int, NodeDetails>>>((Task<Dictionary<int, NodeDetails>> x) =>
                                {
                                    if (x.Result != null)
                                    {
                                        int count = x.Result.Count;
                                    }
                                }), System.Threading.CancellationToken.None, TaskContinuationOptions.LongRunning, TaskScheduler.FromCurrentSynchronizationContext());
                        }
                    }
                    else
                    {
                        // After Trim, a blank or whitespace-only entry ends up here instead of
                        // connecting.
                        MessageBox.Show("Specify a valid site url");
                    }
                }
                catch (Exception ex3)
                {
                    MessageBox.Show(ex3.Message);
                }
            }
            finally
            {
                // This runs in finally, so the entered text goes to the favourites even when blank
                // or when the connect failed, unless the collection is missing.
                this.SaveFavouriteUrl(this.txtBrowseCurrentSiteCollectionURL.Text.Trim());
            }
        }

        private void LoadFavouriteUrls()
        {
            if (Properties.Settings.Default.FavouriteURL != null)
            {
                // favouriteUrls takes the stored collection, and AddCollection fills the URL box's
                // suggestions from it.
                this.favouriteUrls = Properties.Settings.Default.FavouriteURL;
                this.txtBrowseCurrentSiteCollectionURL.AddCollection(this.favouriteUrls);
            }
            else
            {
                // On first run an empty collection is created and saved, so SaveFavouriteUrl's
                // null check passes from then on; until this runs, SaveFavouriteUrl records
                // nothing.
                Properties.Settings.Default.FavouriteURL = new StringCollection();
                Properties.Settings.Default.Save();
            }
        }

        private void SaveFavouriteUrl(string enteredKeyword)
        {
            // StringCollection.Contains compares exact strings, so "/sites/a" and "/sites/a/", or
            // two casings, are stored as separate entries; each new entry is saved at once.
            if ((Properties.Settings.Default.FavouriteURL != null) && !Properties.Settings.Default.FavouriteURL.Contains(enteredKeyword))
            {
                Properties.Settings.Default.FavouriteURL.Add(enteredKeyword);
                Properties.Settings.Default.Save();
            }
        }

        /// <summary>
        /// To get the Image
        /// </summary>
        /// <param name="listType"></param>
        /// <returns></returns>
        public ImageSource GetImageNode(int listType)
        {
            ImageSource imageSource = null;
            try
            {
                // The int is cast directly to ListType; a value that matches no case, including
                // one with no enum member, gets the default icon, the same one used for
                // ExternalList.
                switch ((ListType)listType)
                {
                    case ListType.Announcements:
                        // Each icon is a pack URI into the application's resources, loaded by the
                        // BitmapImage constructor.
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/announcement.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.Contacts:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/contact.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.DiscussionBoard:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/discussion-board.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.DocumentLibrary:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/document-library.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.Events:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/event.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.ExternalList:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/custom-list.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.Folder:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/folder.gif", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.Issues:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/issue.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.Links:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/link.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.PictureLibrary:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/picture-library.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.Site:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/SharePointFoundation16.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.Survey:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/survey.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.Tasks:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/task.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.OSDrive:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/os-drive-16.png", UriKind.RelativeOrAbsolute));
                        break;

                    case ListType.Drive:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/drive-16.png", UriKind.RelativeOrAbsolute));
                        break;

                    default:
                        imageSource = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/custom-list.png", UriKind.RelativeOrAbsolute));
                        break;
                }
            }
            catch (Exception ex)
            {
                // If loading an image throws, the message is shown and null is returned, leaving
                // the caller's Image without a source.
                MessageBox.Show(ex.Message, "GetImageNode");
            }
            return imageSource;
        }

        /// <summary>
        /// Init Expanded
        /// </summary>    
        private void OnExpand(object sender, RoutedEventArgs e)
        {
            try
            {
                TreeView tree = null;
                TreeViewItem item = null;
                StackPanel header = null;
                string url = string.Empty;

                // Three event sources are handled: the TreeView itself, which uses its selected
                // item; a context-menu item, whose PlacementTarget here is the TreeView; or a
                // TreeViewItem whose Expanded event bubbled up.
                if (e.Source is TreeView)
                {
                    tree = (TreeView)e.Source;

                    if ((TreeViewItem)tree.SelectedItem != null)
                    {
                        item = (TreeViewItem)tree.SelectedItem;
                        header = (StackPanel)item.Header;
                        url = header.ToolTip.ToString();

                        // Refresh is hidden and cancel shown while the node loads; the same two
                        // indexes are swapped back when it finishes.
                        header.Children[3].Visibility = System.Windows.Visibility.Collapsed;

                        header.Children[4].Visibility = System.Windows.Visibility.Visible;
                    }
                }

                else
                {
                    if (e.Source is MenuItem)
                    {
                        item = (((e.Source as MenuItem).Parent as ContextMenu).PlacementTarget as TreeView).SelectedItem as TreeViewItem;
                    }
                    else
                    {
                        item = (TreeViewItem)e.Source;
                    }

                    if (item != null)
                    {
                        header = (StackPanel)item.Header;
                        url = header.ToolTip.ToString();

                        header.Children[3].Visibility = System.Windows.Visibility.Collapsed;

                        header.Children[4].Visibility = System.Windows.Visibility.Visible;

                        // Walks up to the top-level TreeViewItem, whose parent is the TreeView
                        // whose Name is checked below.
                        TreeViewItem item2 = (TreeViewItem)header.Parent;

                        while (item2.Parent is TreeViewItem)
                        {
                            item2 = (TreeViewItem)item2.Parent;
                        }
                        tree = (TreeView)item2.Parent;
                    }
                }

                // loadedUrls skips a node whose URL already loaded; such a node takes the else
                // branch, which only resets its buttons and placeholder.
                if (item != null && !loadedUrls.Contains(url))
                {

                    Action action = null;

                    Func<Dictionary<int, NodeDetails>> func = null;

                    {
                        // Swapping at index 0 keeps the buttons at 3 and 4 for the later restore.
                        header.Children.RemoveAt(0);
                        CircularProgressBar border = new CircularProgressBar();
                        header.Children.Insert(0, border);

                        this.cancellationTokenSource = new CancellationTokenSource();
                        CancellationToken token = cancellationTokenSource.Token;

                        // The panel's Tag lets OnCancelClick cancel exactly this node's load.
                        header.Tag = cancellationTokenSource;

                        SPWeb web = null;
                        bool isSiteConnected = true;

                        Task<Dictionary<int, NodeDetails>> loadSubWeb = null;
                        if (tree.Name.Contains("SourceView"))
                        {
                            item.Items.Clear();
                            // Site nodes take this path, which never adds to loadedUrls, so a site
                            // node is enumerated again each time it expands.
                            if (header.Uid == "1")
                            {
                                TaskFactory factory = Task.Factory;
                                Action action2 = action ?? (Action)delegate
                                {
                                    string empty;
                                    Action action3 = null;
                                    try
                                    {
                                        if (url.EndsWith("/"))
                                        {
                                            url = url.TrimEnd('/');
                                        }
                                        // The captured url is trimmed and decoded in place; e.g.
                                        // "/sites/a%20b/" connects as "/sites/a b".
                                        url = HttpUtility.UrlDecode(url);
                                        empty = string.Empty;
                                        web = requestManager.Connect(url, ref empty, null);
                                    }
                                    catch (Exception ex4)
                                    {
                                        isSiteConnected = false;
                                        MessageBox.Show(ex4.Message, "Dockit SharePoint Manager");
                                    }

                                    {
                                        if (isSiteConnected)
                                        {
                                            // Only runs when the connect did not throw; in either
                                            // case the header is restored afterwards.
                                            EnumerateWeb(web, IsSubSite: true, ref token, item);
                                        }
                                        Dispatcher dispatcher = Dispatcher;
                                        Action action4 = action3 ?? (Action)delegate
                                        {
                                            // item.Header is the same panel as header, so the icon
                                            // and button indexes match.
                                            StackPanel stackPanel = item.Header as StackPanel;
                                            int result2 = 0;
                                            int.TryParse(stackPanel.Uid, out result2);
                                            header.Children.RemoveAt(0);
                                            Image newChild2 = new Image
                                            {
                                                Source = GetImageNode(result2)
                                            };
                                            header.Children.Insert(0, newChild2);
                                            Button button2 = (Button)stackPanel.Children[3];
                                            button2.Visibility = System.Windows.Visibility.Visible;
                                            button2 = (Button)stackPanel.Children[4];
                                            button2.Visibility = System.Windows.Visibility.Collapsed;
                                        };
                                        // Invoke marshals the restore to the UI thread and waits
                                        // for it, since this delegate runs on a pool thread.
                                        dispatcher.Invoke(action4, DispatcherPriority.Background);
                                    }
                                };
                                factory.StartNew(action2, token);
                            }
                            else
                            {
                                TaskFactory<Dictionary<int, NodeDetails>> factory2 = Task<Dictionary<int, NodeDetails>>.Factory;
                                func = (func ?? (Func<Dictionary<int, NodeDetails>>)(() => GetSourceObject(url, item, ref token, web)));
                                loadSubWeb = factory2.StartNew(func, token);
                            }
                        }

                        if (loadSubWeb != null)
                        {
                            item.Items.Clear();
                            Task<Dictionary<int, NodeDetails>> task = loadSubWeb;
                            Action<Task<Dictionary<int, NodeDetails>>> action2 = delegate (Task<Dictionary<int, NodeDetails>> x)
                            {
                                // Only a load that was not cancelled is recorded, so expanding a
                                // cancelled node again retries it.
                                if (!x.IsCanceled)
                                {
                                    loadedUrls.Add(url);
                                }
                                // AddNodes replaces the children and restores the header on the UI
                                // thread.
                                AddNodes(x.Result, ref item);
                            };
                            task.ContinueWith(action2, System.Threading.CancellationToken.None, TaskContinuationOptions.LongRunning, TaskScheduler.FromCurrentSynchronizationContext());
                        }
                    }
                }
                else
                {
                    // Already-loaded node: cancel is hidden and refresh shown without any new
                    // load.
                    header.Children[4].Visibility = System.Windows.Visibility.Collapsed;

                    header.Children[3].Visibility = System.Windows.Visibility.Visible;

                    // A lone child whose header is not a StackPanel is the empty placeholder from
                    // AddNodes, and removing it drops the node's expander.
                    if (item != null && item.HasItems == true && item.Items.Count == 1)
                    {
                        TreeViewItem treeViewItem3 = item.Items[0] as TreeViewItem;
                        StackPanel stackPanel2 = treeViewItem3.Header as StackPanel;

                        if (stackPanel2 == null)
                        {
                            item.Items.RemoveAt(0);
                        }
                    }
                }
            }
            catch (Exception ex4)
            {
                // Any failure while finding or loading the node is shown with the caption
                // "OnExpand".
                MessageBox.Show(ex4.Message, "OnExpand");
            }
        }

        /// <summary>
        /// Connects to the source site, records the user ID, root-web flag, server version and
        /// provider in taskSettings.SourceSite, and fills the user list that the selected report needs. It
        /// always returns null.
        /// </summary>
        private Dictionary<int, NodeDetails> LoadSite(string url, ref CancellationToken cancellationToken, NetworkCredential credential)
        {
            try
            {
                try
                {
                    // TrimEnd removes every trailing slash, and UrlDecode turns escapes such as
                    // %20 into characters before the connect.
                    if (url.EndsWith("/"))
                    {
                        url = url.TrimEnd('/');
                    }
                    url = HttpUtility.UrlDecode(url);
                    string message = string.Empty;
                    // currentSPWeb keeps the connected site for later use by this page.
                    currentSPWeb = requestManager.Connect(url, ref message, null);
                    // The credential's UserName is looked up as a login name, and the user ID
                    // found is kept for the report; a null credential throws and is shown by the
                    // outer catch.
                    string userId = currentSPWeb.QueryUserID(credential.UserName, UserIDQueryType.LoginName, ref message);
                    taskSettings.SourceSite.UserId = userId;

                    SPWeb rootWeb = currentSPWeb.GetRootWeb(currentSPWeb);
                    // IsRootWeb is set only when the root web's Url equals this web's; nothing
                    // here sets it back to false.
                    if (rootWeb != null && rootWeb.Url == currentSPWeb.Url)
                    {
                        taskSettings.SourceSite.IsRootWeb = true;
                    }

                    SiteDetails sourceSite = taskSettings.SourceSite;
                    // ServerVersion keeps only the major number, while ServerFullVersion joins all
                    // four parts with dots.
                    int majorVersion = currentSPWeb.Version.Major;
                    sourceSite.ServerVersion = majorVersion.ToString();
                    taskSettings.SourceSite.ServerFullVersion = string.Format("{0}.{1}.{2}.{3}", currentSPWeb.Version.Major, currentSPWeb.Version.Minor, currentSPWeb.Version.Phase, currentSPWeb.Version.Increment);
                    taskSettings.SourceSite.Provider = requestManager.Provider;

                    // selectedReportName holds the selected report name, and these string comparisons decide
                    // which users are listed.
                    if (selectedReportName == "User Visits")
                    {
                        try
                        {
                            foreach (SharePointUser user in currentSPWeb.AllUsers)
                            {
                                if (!user.IsDomainGroup)
                                {
                                    string loginName = user.LoginName.Split('|').LastOrDefault();
                                    lstComboModel.Add(new ComboboxModel { DisplayName = user.Name, Name = loginName });
                                }
                            }
                            // The users are collected on the worker thread and bound on the UI
                            // thread. lstComboModel is appended to and never cleared here, so connecting
                            // again adds the same users once more.
                            this.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                UsersListBox.ItemsSource = lstComboModel;
                            }));
                        }
                        catch (Exception ex)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "Load", ex.Message);
                        }
                    }
                    else if (selectedReportName == "Inaccessible Objects")
                    {
                        try
                        {
                            foreach (SharePointUser user in currentSPWeb.AllUsers)
                            {
                                // Domain groups are skipped here too, but the full login name is
                                // kept.
                                if (!user.IsDomainGroup)
                                {
                                    lstComboModel.Add(new ComboboxModel { DisplayName = user.Name, Name = user.LoginName });
                                }
                            }
                            this.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                UsersListBox.ItemsSource = lstComboModel;
                            }));
                        }
                        catch (Exception ex)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "Load", ex.Message);
                        }
                    }
                    else if (selectedReportName == "Effective Permissions of Sites" || selectedReportName == "Effective Permissions of Lists" || selectedReportName == "Effective Permissions of List Items" || selectedReportName == "Effective Permissions of Users")
                    {
                        try
                        {
                            // All rows of SiteUserGroup are listed, with no group filtering, for
                            // each of the four permission reports.
                            foreach (SiteUserGroup.UserGroupRow row in currentSPWeb.SiteUserGroup)
                            {
                                lstComboModel.Add(new ComboboxModel { DisplayName = row.Name, Name = row.LoginName });
                            }
                            this.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                UsersListBox.ItemsSource = lstComboModel;
                            }));
                        }
                        catch (Exception ex)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "Load", ex.Message);
                        }
                    }
                }
                catch (Exception)
                {
                    // Rethrowing passes the failure unchanged to the outer catch, which shows it
                    // with the caption "Load".
                    throw;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Load");
            }

            return null;
        }

        /// <summary>
        /// Builds the inventory of one web under the given tree node. The report types listed in
        /// reportWithScopeWithItems first store site values through SaveValue. The tree is then filled by an
        /// InventoryHandler as items arrive, and the method always returns null.
        /// </summary>
        public Dictionary<int, NodeDetails> EnumerateWeb(SPWeb web, bool IsSubSite, ref CancellationToken cancellationToken, TreeViewItem treeViewitem)
        {
            try
            {
                TreeViewItem item = treeViewitem;
                // reportWithScopeWithItems is matched against the selected report name; only those
                // reports enumerate the web's lists before its inventory.
                if (reportWithScopeWithItems.Contains(selectedReportName))
                {
                    EnumerateList(web, ref cancellationToken, item);
                }

                try
                {
                    // The version family chooses which inventory call is used; both get a handler
                    // built with the same arguments and rooted at the web's URL.
                    if (web.Version.Family != SPVersionFamily.SoapWeb)
                    {
                        InventoryHandler inventoryObject = new InventoryHandler(this, web, web.Url, item, cancellationToken, false);
                        web.GetWebInventory(inventoryObject);
                    }
                    else
                    {
                        InventoryHandler inventoryObject = new InventoryHandler(this, web, web.Url, item, cancellationToken, false);
                        web.GetSoapWebInventory(inventoryObject);
                    }
                }
                catch (Exception ex4)
                {
                    // A failure in the inventory call is logged rather than shown, so the caller
                    // still restores the node's header.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Dockit SharePoint Manager", "EnumerateWeb-subWeb", ex4.Message);
                }

            }
            catch (Exception ex4)
            {
                MessageBox.Show(ex4.Message, "EnumerateWeb");
            }

            return null;
        }

        /// <summary>
        /// Starts an inventory of a whole list: the null folder makes ProcessItems root the handler
        /// at the list's URL, with the index starting at 1 and an empty role.
        /// </summary>
        private void EnumerateListItems(SPList list, TreeViewItem item, ref CancellationToken cancellationToken)
        {
            try
            {
                int index = 1;
                ProcessItems(list, null , item, ref index, "", ref cancellationToken);
            }
            catch (Exception ex4)
            {
                MessageBox.Show(ex4.Message, "EnumerateListItems");
            }
        }
        
        /// <summary>
        /// Binds the document library to treeview.
        /// </summary>
        /// <param name="list"></param>
        /// <param name="folder"></param>
        /// <param name="item"></param>
        /// <param name="index"></param>
        private void ProcessItems(SPList list, SPFolder folder, TreeViewItem item, ref int index, string role, ref CancellationToken cancellationToken)
        {
            try
            {
                // A token that is already cancelled skips the inventory entirely; after that,
                // stopping is left to the handler, which receives the same token.
                if (!cancellationToken.IsCancellationRequested)
                {
                    // With a folder the handler is rooted at the folder's URL; otherwise at the
                    // list's URL.
                    if (folder != null)
                    {
                        InventoryHandler inventoryObject = new InventoryHandler(this, list.ParentWeb, folder.AbsoluteUrl, item, cancellationToken, false);
                        // BaseType is copied from the list onto the handler before the inventory
                        // starts.
                        inventoryObject.BaseType = list.BaseType;
                        list.GetInventory(inventoryObject, false, true);

                    }
                    else
                    {
                        InventoryHandler inventoryObject = new InventoryHandler(this, list.ParentWeb, list.AbsoluteUrl, item, cancellationToken, false);
                        inventoryObject.BaseType = list.BaseType;
                        list.GetInventory(inventoryObject, false, true);

                    }
                }
            }
            catch (Exception ex4)
            {
                MessageBox.Show(ex4.Message, "ProcessItems");
            }
        }
    }
}
