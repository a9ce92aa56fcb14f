/*
 * Clears the stored source and target comparison tables, rebuilds the category child nodes under
 * the site-collection tree node, and gathers the primary job's webs and lists while recording a
 * matching key for each. The stored agent type (_agentType) decides which keys are used: URLs and
 * titles with different agents, IDs with the same agent. FindAgentType works out such a value from
 * the settings. ShowTracker loads one node type's data on the thread pool and passes the result to
 * the tree view. The initialization and finalization methods move a shared status text and
 * progress bar through fixed percentages, and two nested tracker classes keep a reference back to
 * this tracker so they can reach its state.
 */
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>
        /// Empties every source and target comparison table in one unit of work. Passing each DbSet
        /// to its own RemoveRange makes Entity Framework query and load all rows of that set and
        /// mark them deleted. Nothing is written until SaveChanges at the end, so a failure before
        /// that call leaves the tables as they were.
        /// </summary>
        private void DeleteSPCompareData()
        {
            // The connection string comes from DBConnectionString, and the context is disposed when the block
            // ends.
            using (SharePointContext dataContext = new SharePointContext(DBConnectionString.GetConnectionString()))
            {
                // The order of these calls does not set the order of the SQL deletes, because
                // Entity Framework sorts them by the relationships in its model. There are twelve
                // source/target pairs, and all of them are emptied.
                dataContext.SourceSites.RemoveRange(dataContext.SourceSites);
                dataContext.TargetSites.RemoveRange(dataContext.TargetSites);
                dataContext.SourceSiteGroups.RemoveRange(dataContext.SourceSiteGroups);
                dataContext.TargetSiteGroups.RemoveRange(dataContext.TargetSiteGroups);
                dataContext.SourceSiteFeatures.RemoveRange(dataContext.SourceSiteFeatures);
                dataContext.TargetSiteFeatures.RemoveRange(dataContext.TargetSiteFeatures);
                dataContext.SourceSiteContentTypes.RemoveRange(dataContext.SourceSiteContentTypes);
                dataContext.TargetSiteContentTypes.RemoveRange(dataContext.TargetSiteContentTypes);
                dataContext.SourceSiteColumns.RemoveRange(dataContext.SourceSiteColumns);
                dataContext.TargetSiteColumns.RemoveRange(dataContext.TargetSiteColumns);
                dataContext.SourceSiteCollection.RemoveRange(dataContext.SourceSiteCollection);
                dataContext.TargetSiteCollection.RemoveRange(dataContext.TargetSiteCollection);
                dataContext.SourceSiteUsers.RemoveRange(dataContext.SourceSiteUsers);
                dataContext.TargetSiteUsers.RemoveRange(dataContext.TargetSiteUsers);
                dataContext.SourceSiteTemplates.RemoveRange(dataContext.SourceSiteTemplates);
                dataContext.TargetSiteTemplates.RemoveRange(dataContext.TargetSiteTemplates);
                dataContext.SourceSiteListTemplates.RemoveRange(dataContext.SourceSiteListTemplates);
                dataContext.TargetSiteListTemplates.RemoveRange(dataContext.TargetSiteListTemplates);
                dataContext.SourceSitePermissions.RemoveRange(dataContext.SourceSitePermissions);
                dataContext.TargetSitePermissions.RemoveRange(dataContext.TargetSitePermissions);
                dataContext.SourceSiteWebParts.RemoveRange(dataContext.SourceSiteWebParts);
                dataContext.TargetSiteWebParts.RemoveRange(dataContext.TargetSiteWebParts);
                dataContext.SourceLists.RemoveRange(dataContext.SourceLists);
                dataContext.TargetLists.RemoveRange(dataContext.TargetLists);
                // SaveChanges sends all the marked deletes in one transaction by default, so on an
                // exception no rows are removed.
                dataContext.SaveChanges();
            }
        }

        /// <summary>
        /// Prepares the site-collection node for display. If nodeInfoList holds no SiteCollections
        /// entry, it does nothing. Otherwise it starts a feature load in the background, drops the
        /// FeatureDefinition items, and gives each remaining Web or List item a fresh set of empty
        /// category nodes.
        /// </summary>
        public async Task LoadTracker()
        {
            // List.Find returns the first match or null, so only the first SiteCollections entry
            // is used.
            SPTreeNodeInformation compareData = nodeInfoList.Find(p => p.SPTreeNodeType == SPTreeNodeType.SiteCollections);
            if (compareData != null)
            {
                // The feature load runs on the thread pool with the primary job ID of _settings[1]
                // and the IDs of Items[0] and Items[1]. It therefore needs at least two settings
                // and at least two items.
                Task<List<FeatureDefinition>> GetFeatures = Task.Run(() => GetSiteTreeNodeData(_settings[1].PrimaryJobId,compareData.Items[0].ID, compareData.Items[1].ID,0,string.Empty));
                // GetType compares the exact runtime type, so only items whose type is exactly
                // FeatureDefinition are removed. Items of derived types are kept.
                compareData.Items = compareData.Items.Except(compareData.Items.Where(p => p.GetType() == typeof(FeatureDefinition))).ToList();
                // Items was just rebuilt with Enumerable.Except, which returns distinct elements,
                // so an item that was listed twice now appears once.
                foreach (SPTreeNodeItem item in compareData.Items)
                {
                    // Child is cleared first so that a repeated LoadTracker call rebuilds the
                    // categories instead of appending to the earlier ones. Items that are neither
                    // exactly Web nor exactly List end up with no children.
                    item.Child.Clear();
                    // Like the filter above, this check uses the exact runtime type, so a subclass
                    // of Web gets no categories here.
                    if (item.GetType() == typeof(Web))
                    {
                        // Each Add creates a new node with the flag false and its own resource
                        // icon. The order of these calls is the order the nodes appear in Child,
                        // and a Web gets 21 of them.
                        item.Child.Add(new SPTreeNodeInformation("Site Columns", "http://www.pelvera.com/spcompare/treenode/sitecolumns", SPTreeNodeType.SiteCollectionColumns, false, Properties.Resources.SiteColumns16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Columns", "http://www.pelvera.com/spcompare/treenode/sitecolumns", SPTreeNodeType.SiteCollectionColumns, false, Properties.Resources.SiteColumns16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Columns", "http://www.pelvera.com/spcompare/treenode/sitecolumns", SPTreeNodeType.SiteCollectionColumns, false, Properties.Resources.SiteColumns16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Columns", "http://www.pelvera.com/spcompare/treenode/sitecolumns", SPTreeNodeType.SiteCollectionColumns, false, Properties.Resources.SiteColumns16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Features", "http://www.pelvera.com/spcompare/treenode/features", SPTreeNodeType.SiteCollectionFeatures, false, Properties.Resources.Feature16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Content Types", "http://www.pelvera.com/spcompare/treenode/contenttypes", SPTreeNodeType.SiteCollectionContentTypes, false, Properties.Resources.ContentTypes16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Content Types", "http://www.pelvera.com/spcompare/treenode/contenttypes", SPTreeNodeType.SiteCollectionContentTypes, false, Properties.Resources.ContentTypes16X16));
                        item.Child.Add(new SPTreeNodeInformation("List Templates", "http://www.pelvera.com/spcompare/treenode/listtemplates", SPTreeNodeType.SiteCollectionListTemplates, false, Properties.Resources.ListTemplate16X16));
                        item.Child.Add(new SPTreeNodeInformation("List Templates", "http://www.pelvera.com/spcompare/treenode/listtemplates", SPTreeNodeType.SiteCollectionListTemplates, false, Properties.Resources.ListTemplate16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Groups", "http://www.pelvera.com/spcompare/treenode/groups", SPTreeNodeType.SiteCollectionGroups, false, Properties.Resources.Group16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Groups", "http://www.pelvera.com/spcompare/treenode/groups", SPTreeNodeType.SiteCollectionGroups, false, Properties.Resources.Group16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Users", "http://www.pelvera.com/spcompare/treenode/users", SPTreeNodeType.SiteCollectionUsers, false, Properties.Resources.User16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Users", "http://www.pelvera.com/spcompare/treenode/users", SPTreeNodeType.SiteCollectionUsers, false, Properties.Resources.User16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Templates", "http://www.pelvera.com/spcompare/treenode/templates", SPTreeNodeType.SiteCollectionTemplates, false, Properties.Resources.Template16X16));
                        item.Child.Add(new SPTreeNodeInformation("Site Templates", "http://www.pelvera.com/spcompare/treenode/templates", SPTreeNodeType.SiteCollectionTemplates, false, Properties.Resources.Template16X16));
                        item.Child.Add(new SPTreeNodeInformation("Permissions", "http://www.pelvera.com/spcompare/treenode/permissions", SPTreeNodeType.SiteCollectionPermission, false, Properties.Resources.Icons_Permission_16x16));
                        item.Child.Add(new SPTreeNodeInformation("Permission Levels", "http://www.pelvera.com/spcompare/treenode/permissionslevels", SPTreeNodeType.SiteCollectionPermissionLevel, false, Properties.Resources.Icons_Permission_16x16));
                        item.Child.Add(new SPTreeNodeInformation("Web Parts", "http://www.pelvera.com/spcompare/treenode/webparts", SPTreeNodeType.SiteCollectionWebPart, false, Properties.Resources.WebPart16X16));
                        item.Child.Add(new SPTreeNodeInformation("Lists and Libraries", "http://www.pelvera.com/spcompare/treenode/lists", SPTreeNodeType.ListsAndLibraries, false, Properties.Resources.ListandLibraries16X16));
                        item.Child.Add(new SPTreeNodeInformation("Lists and Libraries", "http://www.pelvera.com/spcompare/treenode/lists", SPTreeNodeType.ListsAndLibraries, false, Properties.Resources.ListandLibraries16X16));
                        item.Child.Add(new SPTreeNodeInformation("Lists and Libraries", "http://www.pelvera.com/spcompare/treenode/lists", SPTreeNodeType.ListsAndLibraries, false, Properties.Resources.ListandLibraries16X16));
                    }
                    else if (item.GetType() == typeof(List))
                    {
                        // The non-generic List here is the model type, not
                        // System.Collections.Generic.List<T>. A list item receives nine category
                        // nodes in this order.
                        item.Child.Add(new SPTreeNodeInformation("List Content Types", "http://www.pelvera.com/spcompare/treenode/listcontenttype", SPTreeNodeType.ListContentType, false, Properties.Resources.ContentTypes16X16));
                        item.Child.Add(new SPTreeNodeInformation("List Event Reciever", "http://www.pelvera.com/spcompare/treenode/listeventreceivers", SPTreeNodeType.ListEventRecever, false, Properties.Resources.Icons_EventReceiver_16x16));
                        item.Child.Add(new SPTreeNodeInformation("List Columns", "http://www.pelvera.com/spcompare/treenode/listcolumns", SPTreeNodeType.ListColumn, false, Properties.Resources.ListColumn16X16));
                        item.Child.Add(new SPTreeNodeInformation("List Forms", "http://www.pelvera.com/spcompare/treenode/listforms", SPTreeNodeType.ListForm, false, Properties.Resources.ListForm16X16));
                        item.Child.Add(new SPTreeNodeInformation("List User Custom Actions", "http://www.pelvera.com/spcompare/treenode/listcustomactions", SPTreeNodeType.ListUserCustomAction, false, Properties.Resources.Icons_PlaceholderMenu_16x16));
                        item.Child.Add(new SPTreeNodeInformation("List Views", "http://www.pelvera.com/spcompare/treenode/listviews", SPTreeNodeType.ListView, false, Properties.Resources.ListViews16X16));
                        item.Child.Add(new SPTreeNodeInformation("List Workflow", "http://www.pelvera.com/spcompare/treenode/workflows", SPTreeNodeType.ListWorkflow, false, Properties.Resources.Icons_Workflow_16x16));
                        item.Child.Add(new SPTreeNodeInformation("List Permissions", "http://www.pelvera.com/spcompare/treenode/permissions", SPTreeNodeType.ListPermission, false, Properties.Resources.Icons_Permission_16x16));
                        item.Child.Add(new SPTreeNodeInformation("List Content with Metadata", "http://www.pelvera.com/spcompare/treenode/files", SPTreeNodeType.ListContents, false, Properties.Resources.Icons_Item_16x16));
                    }
                }
                string webApplicationUrl = _settings[1].NodeText;
            }
        }
        /// <summary>
        /// Returns the lists of primaryJobID. It also appends to WebID a key for every cached list,
        /// whatever its job. With different agents the key is the title plus the parent web URL;
        /// with the same agent it is the list ID. A key already in WebID is not added again. If
        /// compareDataModelList is null, WebID is left unchanged and an empty list is returned.
        /// </summary>
        private List<List> GetPrimaryList(int primaryJobID, ref List<ListProperty> WebID)
        {
            List<List> compareResult = new List<List>();
            if (compareDataModelList != null)
            {
                List<ListProperty> listProperties;
                if (_agentType == AgentType.DifferentAgent)
                {
                    // Only the fields that make up the key are filled; the other ListProperty
                    // members keep their defaults.
                    listProperties = compareDataModelList.Select(lst => new ListProperty() { Title = lst.Title, Url = lst.ParentWebUrl }).ToList();
                }
                else
                    listProperties = compareDataModelList.Select(lst => new ListProperty() { Id = lst.ID }).ToList();
                // Each key is checked against WebID as WebID grows, so duplicates inside the cache
                // are skipped too. Two lists titled Tasks under /sites/a give one entry, while
                // Tasks under /sites/a and Tasks under /sites/b give two.
                foreach (ListProperty lstproperty in listProperties)
                {
                    bool exists = false;
                    // String == is an ordinal comparison, so differences in letter case in Title
                    // or Url make two keys count as distinct.
                    if (_agentType == AgentType.DifferentAgent)
                        exists = WebID.Where(p => p.Title == lstproperty.Title && p.Url == lstproperty.Url).Count() > 0;
                    else
                        exists = WebID.Where(p => p.Id == lstproperty.Id).Count() > 0;
                    if (!exists)
                        WebID.Add(lstproperty);
                }
                compareResult.AddRange(compareDataModelList.Where(lst => lst.JobId == primaryJobID));
            }
            return compareResult;
        }
        /// <summary>
        /// Works like GetPrimaryList for webs. It appends the key of every cached web, of any job,
        /// to WebID and returns only the webs of primaryJobId. Keys are server-relative URLs with
        /// different agents and IDs otherwise. There is no duplicate check here, so calling it
        /// twice with the same list adds each key twice.
        /// </summary>
        public List<Web> GetPrimarySite(int primaryJobId, ref List<string> WebID)
        {
            List<Web> compareResult = new List<Web>();
            if (compareDataModelWebs != null)
            {
                if (_agentType == AgentType.DifferentAgent)
                {
                    WebID.AddRange(compareDataModelWebs.Select(item => item.ServerRelativeUrl).ToList());
                }
                else
                    WebID.AddRange(compareDataModelWebs.Select(item => item.ID).ToList());
                compareResult.AddRange(compareDataModelWebs.Where(w => w.JobId == primaryJobId));
            }
            return compareResult;
        }

        /// <summary>
        /// Loads and shows the data for one tree node type. The wait cursor is set on the calling
        /// thread, but the loading runs in a thread-pool task that this method starts and does not
        /// await. The method therefore returns before the data arrives.
        /// </summary>
        public void ShowTracker(SPTreeNodeType compareNode, bool IsPropertyChanged)
        {
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                Task.Run(async () =>
               {
                   // injectUserInformation picks the node information for compareNode. A null
                   // result ends the task with nothing loaded.
                   SPTreeNodeInformation compareNodeInformation = injectUserInformation(nodeInfoList, compareNode);
                   if (compareNodeInformation != null)
                   {
                       // The tree data is fetched for the primary job of _settings[1] with the
                       // flag false. The resulting int-keyed map of item lists is handed whole to
                       // loadTreeNodeItemToTreeView.
                       Task<Dictionary<int, List<SPTreeNodeItem>>> loadTreeNodeDataTask = Task.Run(() => GetExtraListTreeNodeData(compareNodeInformation, false, compareNode, _settings[1].PrimaryJobId));
                       Dictionary<int, List<SPTreeNodeItem>> sPCompareTreeNodeItems = await loadTreeNodeDataTask;
                       loadTreeNodeItemToTreeView(sPCompareTreeNodeItems);
                       // Property values are reloaded only when IsPropertyChanged is true, and
                       // only for site content types and list views; for any other node type the
                       // flag has no effect. Each reload starts after the tree items have been
                       // loaded.
                       if (IsPropertyChanged)
                       {
                           if (compareNode == SPTreeNodeType.SiteCollectionContentTypes)
                               await Task.Run(() => loadSiteContentTypePropertyValues(_settings[1].PrimaryJobId));
                           else if (compareNode == SPTreeNodeType.ListView)
                               await Task.Run(() => loadListViewPropertyValues(_settings[1].PrimaryJobId));
                       }
                   }
               });
                Cursor.Current = Cursors.Arrow;
            }
            catch (Exception er)
            {
                // Exceptions caught here are logged under the source name TrackBase together with
                // the method name.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "ShowTracker()", er);
            }
        }

        /// <summary>
        /// Decides whether the jobs in _settings came from one agent or from several. It starts
        /// from SameAgent and walks the settings in order. A JobType of "T301" sets DifferentAgent
        /// without reading an agent name. For any other setting, the first entry's source agent
        /// becomes the reference name, and each later name either matches it, setting SameAgent, or
        /// differs, which settles on DifferentAgent. With an empty _settings, SameAgent is
        /// returned.
        /// </summary>
        public AgentType FindAgentType()
        {
            AgentType agentType = AgentType.SameAgent;
            // If the first entry is a "T301" job, the reference name stays the empty string, so
            // the next non-"T301" setting differs unless its agent name is empty.
            string agentName = "";
            foreach (InventorySettings task in _settings)
            {
                string jobType = task.JobType;
                // Because the loop continues after a "T301" entry, a later matching agent can set
                // the result back. For example, [X on agent A, T301, Y on agent A] returns
                // SameAgent, while [X on agent A, T301] returns DifferentAgent.
                if (jobType == "T301")
                {
                    agentType = AgentType.DifferentAgent;
                    continue;
                }
                else
                {
                    // A TaskSettings instance is built from the setting's task name and job type
                    // only to read its source agent name.
                    TaskSettings taskSettings = TaskSettings.CreateInstance(task.TaskName, task.JobType);
                    string sourceAgentName = taskSettings.SourceAgent.AgentName;
                    if (task == _settings[0])
                        agentName = sourceAgentName;
                    else
                    {
                        if (agentName == sourceAgentName)
                            agentType = AgentType.SameAgent;
                        else
                        {
                            agentType = AgentType.DifferentAgent;
                            // The first mismatch is final; no later settings are examined.
                            break;
                        }
                    }
                }
            }
            return agentType;
        }

        private void addTreeViewNode(SPCompareTreeNode node)
        {
        }

        public void Dispose()
        {
        }
        /// <summary>
        /// Each of these static helpers returns one integer key of an item: UniqueId for settings
        /// and JobId for the data models. That lets them be passed as method groups wherever a
        /// Func&lt;T, int&gt; selector is expected.
        /// </summary>
        private static int injectID(InventorySettings m)
        {
            return m.UniqueId;
        }
        private static int injectFarmJobId(Farm item)
        {
            return item.JobId;
        }
        private static int injectWebApplicationJobId(WebApplication item)
        {
            return item.JobId;
        }
        private static int injectSiteCollectionJobId(SiteCollection item)
        {
            return item.JobId;
        }
        private static int injectWebJobId(Web item)
        {
            return item.JobId;
        }
        private static int injectListJobId(List item)
        {
            return item.JobId;
        }

        /// <summary>
        /// Attaches nodeInfoList to the root tree item. Only when that item already has children
        /// does it call assignNodeInformation on it. TreeTask must hold a TreeViewItemData at index
        /// 0, because the as cast yields null for any other type and the next line would then
        /// throw.
        /// </summary>
        private void loadTree()
        {
            TreeViewItemData treeViewNode = (treeViewUserControl.TreeTask.Items[0] as TreeViewItemData);
            treeViewNode.TreeNodeInformationList = nodeInfoList;
            if (treeViewNode.Children != null && treeViewNode.Children.Count > 0)
                assignNodeInformation(treeViewNode);

        }
        /// <summary>
        /// Switches the tree list view to the inventory status panel by collapsing the tree grid
        /// and showing the status grid.
        /// </summary>
        private void initializationFarmData()
        {
            _treelistView.grdTree.Visibility = Visibility.Collapsed;
            _treelistView.grdInventoryStatus.Visibility = Visibility.Visible;
        }
        /// <summary>
        /// Makes the progress bar and the status bar visible; the Ready steps further down collapse
        /// them again.
        /// </summary>
        private void finalizationFarmData()
        {
            home.TrackProgress.Visibility = Visibility.Visible;
            home.TrackStatusBar.Visibility = Visibility.Visible;
        }

        async Task injectFarmCompareData()
        {

        }

        /// <summary>
        /// Selects the root item of the task tree, which must be a TreeViewItemData at index 0.
        /// </summary>
        private void finalizationTaskData()
        {
            TreeViewItemData sharepointNode = (treeViewUserControl.TreeTask.Items[0] as TreeViewItemData);
            sharepointNode.Selected = true;
        }
        /// <summary>
        /// The list steps from here to finalizationTracking move the shared text and bar through
        /// one sequence: 10 for lists, then 20, 30, 40, 55, 60, 70, 75, 80, 90 and finally 100.
        /// </summary>
        private void finalizationSiteData()
        {
            home.TrackStatus.Text = "Collecting Lists and Libraries";
            home.TrackProgress.Value = 10;
        }

        private void finalizationListCT()
        {
            home.TrackStatus.Text = "Collecting List Content Types";
            home.TrackProgress.Value = 20;
        }
        private void finalizationListEvenReciever()
        {
            home.TrackStatus.Text = "Collecting List Event Recievers";
            home.TrackProgress.Value = 30;
        }
        private void finalizationListColumn()
        {
            home.TrackStatus.Text = "Collecting List Columns";
            home.TrackProgress.Value = 40;
        }
        private void finalizationListForm()
        {
            home.TrackStatus.Text = "Collecting List Forms";
            home.TrackProgress.Value = 55;
        }
        private void finalizationListUserCustomAction()
        {
            home.TrackStatus.Text = "Collecting List User Custom Actions";
            home.TrackProgress.Value = 60;
        }
        private void finalizationListViews()
        {
            home.TrackStatus.Text = "Collecting List Views";
            home.TrackProgress.Value = 70;
        }
        /// <summary>
        /// Only the value changes here, so the status keeps the text of the previous step, for
        /// example "Collecting List Views" after finalizationListViews.
        /// </summary>
        private void finalizationListWorkflow()
        {
            home.TrackProgress.Value = 75;
        }
        private void finalizationListPermission()
        {
            home.TrackStatus.Text = "Collecting List Permissions";
            home.TrackProgress.Value = 80;
        }
        private void finalizationListContentWithMetadata()
        {
            home.TrackStatus.Text = "Collecting List Content with Metadata";
            home.TrackProgress.Value = 90;

        }
        /// <summary>
        /// Ends the list sequence by setting the bar to 100 and then hiding it, while the status
        /// bar stays visible and shows Ready.
        /// </summary>
        private void finalizationTracking()
        {
            home.TrackStatus.Text = "Ready";
            home.TrackProgress.Value = 100;
            home.TrackProgress.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Starts the site sequence at 10, the same value finalizationSiteData uses.
        /// </summary>
        private void initializationSiteData()
        {
            home.TrackStatus.Text = "Collecting Sites";
            home.TrackProgress.Value = 10;
        }
        /// <summary>
        /// Selects the root tree item, which is expected at index 0 as a TreeViewItemData.
        /// </summary>
        private void finalizationSiteCollectionData()
        {
            TreeViewItemData treeViewNode = (treeViewUserControl.TreeTask.Items[0] as TreeViewItemData);
            treeViewNode.Selected = true;
        }
        #region Track Progress
        /// <summary>
        /// The site-collection sequence runs 20, 30, 40, 45, 50, 55, 60, 65, 70, 75, 80, 85, 90, 95
        /// and 100. Several steps change only the text, so the bar keeps its last value, for
        /// example 30 during Site Columns and Site Workflows after the feature step.
        /// </summary>
        private void finalizationSiteCollection_CT()
        {
            home.TrackStatus.Text = "Collecting Site Collections";
            home.TrackProgress.Value = 20;
        }
        private void finalizationSiteCollection_Feature()
        {
            home.TrackStatus.Text = "Collecting Site Features";
            home.TrackProgress.Value = 30;
        }
        private void finalizationSiteCollection_Column()
        {
            home.TrackStatus.Text = "Collecting Site Columns";
        }
        private void finalizationSiteCollection_Workflow()
        {
            home.TrackStatus.Text = "Collecting Site Workflows";
        }
        private void finalizationSiteCollection_Group()
        {
            home.TrackStatus.Text = "Collecting Site Groups";
            home.TrackProgress.Value = 40;
        }
        private void finalizationSiteCollection_ContentType()
        {
            home.TrackStatus.Text = "Collecting Site Content Types";
            home.TrackProgress.Value = 45;
        }
        /// <summary>
        /// The users, list template and site template steps change only the text, so the bar stays
        /// at 45 when they follow the content type step.
        /// </summary>
        private void finalizationSiteCollection_User()
        {
            home.TrackStatus.Text = "Collecting Users";
        }
        private void finalizationSiteCollection_ListTemplate()
        {
            home.TrackStatus.Text = "Collecting List Templates";
        }
        private void finalizationSiteCollection_SiteTemplate()
        {
            home.TrackStatus.Text = "Collecting Site Templates";
        }
        private void finalizationSiteCollection_SitePermission()
        {
            home.TrackStatus.Text = "Collecting Site Permissions";
            home.TrackProgress.Value = 50;
        }
        private void finalizationSiteCollection_PermissionLevel()
        {
            home.TrackStatus.Text = "Collecting Site Permission Levels";
            home.TrackProgress.Value = 55;
        }
        private void finalizationSiteCollection_WebPart()
        {
            home.TrackStatus.Text = "Collecting Site Web Parts";
            home.TrackProgress.Value = 60;
        }
        private void finalizationSiteCollection_Lists()
        {
            home.TrackStatus.Text = "Collecting Lists and Libraries";
            home.TrackProgress.Value = 65;
        }
        private void finalizationSiteCollection_ListContentType()
        {
            home.TrackStatus.Text = "Collecting List Content Types";
            home.TrackProgress.Value = 70;
        }
        private void finalizationSiteCollection_ListEventReciever()
        {
            home.TrackStatus.Text = "Collecting List Event Recievers";
            home.TrackProgress.Value = 75;
        }
        private void finalizationSiteCollection_ListColumn()
        {
            home.TrackStatus.Text = "Collecting List Columns";
            home.TrackProgress.Value = 80;
        }
        private void finalizationSiteCollection_ListForms()
        {
            home.TrackStatus.Text = "Collecting List Forms";
            home.TrackProgress.Value = 85;
        }
        /// <summary>
        /// The custom action and view steps set only the text, so the bar shows 85 when they follow
        /// the list forms step.
        /// </summary>
        private void finalizationSiteCollection_ListCustomActions()
        {
            home.TrackStatus.Text = "Collecting List User Custom Actions";
        }
        private void finalizationSiteCollection_ListViews()
        {
            home.TrackStatus.Text = "Collecting List Views";
        }
        /// <summary>
        /// The workflow and permission steps both set 90, so going from one to the other changes
        /// only the text.
        /// </summary>
        private void finalizationSiteCollection_ListWorkflows()
        {
            home.TrackStatus.Text = "Collecting List Workflows";
            home.TrackProgress.Value = 90;
        }
        private void finalizationSiteCollection_ListPermission()
        {
            home.TrackStatus.Text = "Collecting List Permissions";
            home.TrackProgress.Value = 90;
        }
        private void finalizationSiteCollection_ListContent()
        {
            home.TrackStatus.Text = "Collecting List Content with Metadata";
            home.TrackProgress.Value = 95;
        }
        /// <summary>
        /// Unlike finalizationTracking, this end step hides the status bar as well as the progress
        /// bar.
        /// </summary>
        private void finalizationSiteCollection_Ready()
        { 
            home.TrackStatus.Text = "Ready";
            home.TrackProgress.Value = 100;
            home.TrackProgress.Visibility = Visibility.Collapsed;
            home.TrackStatusBar.Visibility = Visibility.Collapsed;
        }
        #endregion

        /// <summary>
        /// Puts the cached farm names into the outer tracker's tree grid. As a nested class, it can
        /// read the enclosing tracker's private fields through the instance passed to its
        /// constructor.
        /// </summary>
        internal class FarmDataTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Set once by the constructor; every member reaches the grid and the farm data through
            /// this field.
            /// </summary>
            CompareTracker compareTrackerInstance;
            public FarmDataTracker(CompareTracker trackerBase)
            {
                compareTrackerInstance = trackerBase;
            }
            public async Task Load()
            {
            }
            public void Dispose()
            {
            }
            /// <summary>
            /// When called from a thread other than the grid's owner, Invoke runs TrackChanges
            /// again on the owning thread and blocks until that call returns its Task, which is
            /// then awaited. The return stops the off-thread call from touching the grid itself.
            /// </summary>
            public async Task TrackChanges()
            {
                if (compareTrackerInstance._treeGridView.InvokeRequired)
                {
                    await (Task)compareTrackerInstance._treeGridView.Invoke(new Func<Task>(TrackChanges));
                    return;
                }
                // Clearing the grid first means each call leaves exactly one row, built from the
                // current farm cache, which must not be null.
                compareTrackerInstance._treeGridView.Nodes.Clear();
                List<string> farmNames = compareTrackerInstance.compareDataModelFarm.Select(m => m.Name).ToList();
                TreeGridNode node = compareTrackerInstance._treeGridView.Nodes.Add("");
                // Farm names are written across the single new row, one cell per farm, so farms A
                // and B land in cells 0 and 1 and overwrite the empty first value. The grid needs
                // at least as many columns as there are farms, or the cell index is out of range.
                for (int i = 0; i < farmNames.Count(); i++)
                {
                    System.Windows.Forms.DataGridViewCell cell = node.Cells[i];
                    cell.Value = farmNames[i];
                }
            }
        }

        internal partial class WebDataTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Reference to the enclosing tracker, set by the constructor, through which this class
            /// can reach the tracker's private state.
            /// </summary>
            CompareTracker compareTrackerInstance;
            public WebDataTracker(CompareTracker trackerBase)
            {
                compareTrackerInstance = trackerBase;
            }
            public void Dispose()
            {
            }
            public async Task Load()
            {
            }
            public async Task TrackChanges()
            {
            }
        }
    }
}
