/*
 * Builds comparison results between a source and a target SharePoint site by loading the target
 * lists named by the change query, pairing them with source lists by title and parent web URL, and
 * appending ComparisonDetails entries to the owning CompareTracker. ApplicationTrigger keeps no
 * state of its own. It reads the job's tree nodes, the source list snapshots and both client
 * contexts from that tracker, and writes its results only to the tracker's _compareDetails. Load
 * works in two passes. The first walks the non-primary nodes to gather target lists, their key
 * pairs and the secondary web URLs. The second joins source lists to target lists and decides, for
 * each match, whether to record an entry and which shape it takes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class CompareTrackerImpl : ITracker, IDisposable
        {
        }

        internal partial class ApplicationTrigger : ITracker, IDisposable
        {
            /// <summary>
            /// The owning tracker supplies every input (client contexts, job tree nodes, source
            /// list snapshots) and receives every result through its _compareDetails list.
            /// </summary>
            private CompareTracker trackerBase;

            public ApplicationTrigger(CompareTracker trackerBase)
            {
                this.trackerBase = trackerBase;
            }

            /// <summary>
            /// Empty because the trigger owns nothing; the tracker passed to the constructor is not
            /// disposed here.
            /// </summary>
            public void Dispose()
            {
            }

            /// <summary>
            /// Assumes each non-primary node's ParentID, the primary node and each matched list's
            /// JobId resolve to nodes in the job tree; where a lookup finds none, the dereference
            /// after FirstOrDefault throws and Load stops partway.
            /// </summary>
            public async Task Load()
            {
                // The first query data is scoped by the time GetQueryTimeAsync returns, the second
                // is built without a time; GetAllListsForChangeQuery takes them in that order.
                var targetListChangeQueryData = await trackerBase.GetQueryDataAsync(await trackerBase.GetQueryTimeAsync());
                var targetWebsChangeQueryData = await trackerBase.GetQueryDataAsync();

                // SPContext wraps the target context, and it is also used later for the ListExists
                // checks that pass in the source and target contexts explicitly.
                SharePointContext SPContext = new SharePointContext(trackerBase.TargetContext, ApplicationKind.Compare);
                // TargetAllTemplateLists is the pool that every later filter draws from; lists are
                // tied to nodes below through their JobId.
                List<List> TargetAllTemplateLists = await new SPListDataAccess(SPContext).GetAllListsForChangeQuery(targetListChangeQueryData, targetWebsChangeQueryData, new string[] { });

                // Sorting by JobId fixes the order of Targeturlbagdata, so its first URL, used as
                // SecondaryWebUrl, comes from the lowest JobId; for non-primary JobIds 7 and 3,
                // node 3 comes first.
                var targetnodes = (trackerBase.JobInformation.UserToken.Nodes as IEnumerable<SPTreeNodeInformation>).Where(m => !m.IsPrimary).OrderBy(m => m.JobId).ToArray();

                List<List> targetListData = new List<List>();
                // Kept as a List rather than a set so that a list reached through two nodes is
                // counted twice by the duplicate checks in the second pass.
                List<ListProperty> targetTitleNamePairData = new List<ListProperty>();
                HashSet<ListProperty> tempData = new HashSet<ListProperty>();

                List<List> inbetweenTargetListData = new List<List>();

                foreach (var targetnode in targetnodes)
                {
                    // The compare node is the parent of the target node in the job tree, found
                    // through ParentID.
                    var comparenode = trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.JobId == targetnode.ParentID).FirstOrDefault();

                    ComparisonDetails comparisonDetails = new ComparisonDetails();

                    comparisonDetails.PrimaryWebUrl = comparenode.Url;
                    comparisonDetails.PrimaryWebName = comparenode.Name;
                    comparisonDetails.PrimaryWebTemplate = SPListDataAccess.GetTemplateIdConstantName(comparenode.WebTemplateId);
                    comparisonDetails.SecondaryWebUrl = targetnode.Url;
                    comparisonDetails.SecondaryWebName = targetnode.Name;
                    comparisonDetails.SecondaryWebTemplate = SPListDataAccess.GetTemplateIdConstantName(targetnode.WebTemplateId);
                    comparisonDetails.PrimaryJobStatistics = await DatabaseHelper.DatabaseProvider.StatisticsDataAccess.GetJobStatisticsByJobIdAsync(comparenode.JobId);
                    comparisonDetails.SecondaryJobStatistics = await DatabaseHelper.DatabaseProvider.StatisticsDataAccess.GetJobStatisticsByJobIdAsync(targetnode.JobId);

                    // Only lists loaded for this node's JobId belong to this node.
                    comparisonDetails.TargetSporingsAll = TargetAllTemplateLists.Where(m => m.JobId == targetnode.JobId).ToList();

                    // Both branches add this node's lists to targetListData; they differ in the
                    // Filtered flag, which is true only for a job's root node.
                    if (targetnode.IsRootNodeForJob)
                    {
                        targetListData.AddRange(comparisonDetails.TargetSporingsAll);

                        comparisonDetails.Filtered = true;
                    }
                    else
                    {
                        comparisonDetails.Filtered = false;
                        comparisonDetails.TargetSporings = comparisonDetails.TargetSporingsAll.Where(m => m.JobId == targetnode.JobId).ToList();
                        targetListData.AddRange(comparisonDetails.TargetSporings);
                    }

                    // Each list contributes two keys, a Title/Url pair and an Id-only entry; if
                    // the same list ID is added from two nodes, counting by that ID later gives 2.
                    targetTitleNamePairData.AddRange(comparisonDetails.TargetSporingsAll.Select(m => new ListProperty() { Title = m.Title, Url = m.ParentWebUrl }));
                    targetTitleNamePairData.AddRange(comparisonDetails.TargetSporingsAll.Select(m => new ListProperty() { Id = m.ID }));

                    tempData.UnionWith(comparisonDetails.TargetSporingsAll.Select(m => new ListProperty() { Title = m.Title, Url = m.ParentWebUrl }));
                    tempData.UnionWith(comparisonDetails.TargetSporingsAll.Select(m => new ListProperty() { Id = m.ID }));

                    // Left outer join keyed by title plus ParentWebUrl, falling back to SiteUrl
                    // when ParentWebUrl is null; the keys are ListProperty instances, so matching
                    // relies on ListProperty's equality.
                    var joinedLists = from slst in comparisonDetails.SourceSporingsAll.DefaultIfEmpty()
                                      join tlst in comparisonDetails.TargetSporingsAll on new ListProperty
                                      { Title = slst.Title, Url = slst.ParentWebUrl ?? slst.SiteUrl } equals
                                      new ListProperty { Title = tlst.Title, Url = tlst.ParentWebUrl ?? tlst.SiteUrl } into gj
                                      from tl in gj.DefaultIfEmpty()
                                      select new { SourceList = slst, TargetList = tl };

                    // For each pair, the source columns are read through the user's context and
                    // the target columns through the target context.
                    foreach (var item in joinedLists)
                    {
                        ComparisonListDetails comparisonListDetails = new ComparisonListDetails();
                        comparisonListDetails.SourceListName = item.SourceList == null ? null : item.SourceList.Title;
                        comparisonListDetails.DestListName = item.TargetList == null ? null : item.TargetList.Title;

                        SharePointContext sourceContext = new SharePointContext(trackerBase.UserClientContext, ApplicationKind.Compare);
                        SharePointContext targetContext = new SharePointContext(trackerBase.TargetContext, ApplicationKind.Compare);

                        new SPListDataAccess(sourceContext).AddSourceColumnsOfListToComparisonListDetails(comparisonListDetails, item.SourceList);
                        new SPListDataAccess(targetContext).AddTargetColumnsOfListToComparisonListDetails(comparisonListDetails, item.TargetList);
                    }
                }

                // Holds one URL per target node in targetnodes order: the parent node's URL for a
                // job's root node and the node's own URL otherwise.
                List<string> Targeturlbagdata = new List<string>();
                HashSet<string> TargeturlbagTempData = new HashSet<string>();

                // Collects the lists of every non-primary node; a list reached through several
                // nodes appears several times.
                List<List> inbetweenData2 = new List<List>();

                foreach (var targetnode in targetnodes)
                {
                    if (targetnode.IsRootNodeForJob)
                    {
                        Targeturlbagdata.Add(trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.JobId == targetnode.ParentID).FirstOrDefault().Url);

                        inbetweenData2.AddRange(TargetAllTemplateLists.Where(m => m.JobId == targetnode.JobId));
                    }
                    else
                    {
                        inbetweenData2.AddRange(TargetAllTemplateLists.Where(m => m.JobId == targetnode.JobId));
                        Targeturlbagdata.Add(targetnode.Url);
                    }
                }

                // Duplicates are removed by SiteUrl + "/" + RootFolder, keeping the first; two
                // entries for siteA and Docs both give "siteA/Docs" and collapse into one.
                inbetweenTargetListData = inbetweenData2.GroupBy(m => m.SiteUrl + "/" + m.RootFolder).Select(m => m.First()).ToList();

                // Both sides of the test use item.RootFolder, so only SiteUrl decides: an item is
                // appended when targetListData already holds any list on the same site, which can
                // leave the same list in targetListData more than once.
                foreach (var item in inbetweenData2.GroupBy(m => m.SiteUrl + "/" + m.RootFolder).Select(m => m.First()).ToList())
                {
                    if (targetListData.Any(lst => lst.SiteUrl + "/" + item.RootFolder == item.SiteUrl + "/" + item.RootFolder))
                    {
                        targetListData.Add(item);
                    }
                }

                // This second join pairs every source list snapshot with every target list,
                // whatever node it came from, using the same title and URL key.
                var joinedLists2 = from slst in trackerBase.SourceSbtListInformation.DefaultIfEmpty()
                                   join tlst in TargetAllTemplateLists on new ListProperty
                                   { Title = slst.Title, Url = slst.ParentWebUrl ?? slst.SiteUrl } equals
                                   new ListProperty { Title = tlst.Title, Url = tlst.ParentWebUrl ?? tlst.SiteUrl } into gj
                                   from tl in gj.DefaultIfEmpty()
                                   select new { SourceList = slst, TargetList = tl };

                foreach (var joinedItem in joinedLists2)
                {

                    // Source lists with no target counterpart produce no entry.
                    if (joinedItem.TargetList != null)
                    {
                        // Proceeds only when the target list's JobId equals that of the first
                        // CompareSporingsAll entry with the same title and a SiteUrl equal to the
                        // target's ParentWebUrl.
                        if (joinedItem.TargetList.JobId == trackerBase.CompareSporingsAll.Where
                           (m => m.Title == joinedItem.TargetList.Title
                           && m.SiteUrl == joinedItem.TargetList.ParentWebUrl).FirstOrDefault().JobId)
                        {
                            // The column details are built before the branch below, so both kinds
                            // of ComparisonDetails carry the same list entry.
                            ComparisonListDetails comparisonListDetails = new ComparisonListDetails();
                            comparisonListDetails.SourceListName = joinedItem.SourceList == null ? null : joinedItem.SourceList.Title;
                            comparisonListDetails.DestListName = joinedItem.TargetList == null ? null : joinedItem.TargetList.Title;

                            SharePointContext sourceContext = new SharePointContext(trackerBase.UserClientContext, ApplicationKind.Compare);
                            SharePointContext targetContext = new SharePointContext(trackerBase.TargetContext, ApplicationKind.Compare);

                            new SPListDataAccess(sourceContext).AddSourceColumnsOfListToComparisonListDetails(comparisonListDetails, joinedItem.SourceList);
                            new SPListDataAccess(targetContext).AddTargetColumnsOfListToComparisonListDetails(comparisonListDetails, joinedItem.TargetList);


                            // Chooses the branch. The first two alternatives test whether a list
                            // exists in both contexts or in neither, against whether it appears in
                            // inbetweenTargetListData; the last two flag a target list whose ID or
                            // title/URL pair was collected more than once. All four sit inside
                            // Any, so when targetListData is empty the else branch runs.
                            if (targetListData.Any(lst => (SPContext.ListExists(lst.Title, trackerBase.UserClientContext) && SPContext.ListExists(lst.Title, trackerBase.TargetContext) && !inbetweenTargetListData.Any(ilst => ilst.Title == lst.Title && ilst.ParentWebUrl == lst.ParentWebUrl))
                                || (!SPContext.ListExists(lst.Title, trackerBase.UserClientContext) && !SPContext.ListExists(lst.Title, trackerBase.TargetContext) && inbetweenTargetListData.Any(ilst => ilst.Title == lst.Title && ilst.ParentWebUrl == lst.ParentWebUrl))
                                || targetTitleNamePairData.Count(name => name.Id == joinedItem.TargetList.ID) > 1
                                || targetTitleNamePairData.Count(t => t.Title == joinedItem.TargetList.Title && t.Url == joinedItem.TargetList.ParentWebUrl) > 1))
                            {
                                List<CompareTargetListColumn> ListColumn = new List<CompareTargetListColumn>();
                                List<CompareSourceListColumn> SourceListColumn = new List<CompareSourceListColumn> ();
                                foreach(var sourceColumn in comparisonListDetails.SourceListColumnMappings)
                                {
                                    // Keeps only mappings whose JobId matches the
                                    // CompareSporingsAll entry for the source list and whose
                                    // TargetColumns is not null; an empty TargetColumns still
                                    // keeps the source column but adds no target columns.
                                    if (sourceColumn.JobId == trackerBase.CompareSporingsAll.FirstOrDefault(m => m.Title == joinedItem.SourceList.Title && m.SiteUrl == joinedItem.SourceList.ParentWebUrl).JobId 
                                        && sourceColumn.TargetColumns != null)
                                    {
                                        SourceListColumn.Add(sourceColumn);
                                        if(sourceColumn.TargetColumns.Any())
                                        ListColumn.AddRange(sourceColumn.TargetColumns);
                                    }
                                }

                                // An entry is recorded only when either side spans more than one
                                // distinct column ID; target IDs {A, A} with source IDs {B} give 1
                                // and 1, so nothing is added for this list.
                                if (ListColumn.Select(m => m.ListColumnID).Distinct().Count() > 1 ||
                                    SourceListColumn.Select(m => m.ListColumnID).Distinct().Count() > 1)
                                {
                                    ComparisonDetails comparisonDetails = new ComparisonDetails();
                                    // The primary side always describes the node marked IsPrimary,
                                    // not the node this list was loaded for.
                                    var primaryJobID = trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.IsPrimary).FirstOrDefault().JobId;
                                    comparisonDetails.PrimaryWebUrl = trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.JobId == primaryJobID).FirstOrDefault().Url;
                                    comparisonDetails.PrimaryWebName = trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.JobId == primaryJobID).FirstOrDefault().Name;
                                    comparisonDetails.PrimaryWebTemplate = SPListDataAccess.GetTemplateIdConstantName(trackerBase.UserClientContext.Web.WebTemplateId);
                                    // The secondary web is the first collected target URL, from
                                    // the node with the lowest JobId, even when this list came
                                    // from another node.
                                    comparisonDetails.SecondaryWebUrl = Targeturlbagdata.First();
                                    comparisonDetails.SecondaryWebName = trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.Url == Targeturlbagdata.First()).FirstOrDefault().Name;
                                    comparisonDetails.SecondaryWebTemplate = SPListDataAccess.GetTemplateIdConstantName(trackerBase.TargetContext.Web.WebTemplateId);
                                    comparisonDetails.PrimaryJobStatistics = await DatabaseHelper.DatabaseProvider.StatisticsDataAccess.GetJobStatisticsByJobIdAsync(trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.IsPrimary).FirstOrDefault().JobId);
                                    comparisonDetails.SecondaryJobStatistics = await DatabaseHelper.DatabaseProvider.StatisticsDataAccess.GetJobStatisticsByJobIdAsync(trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.JobId == joinedItem.TargetList.JobId).FirstOrDefault().JobId);
                                    comparisonDetails.PrimaryWebId = trackerBase.JobInformation.UserToken.Query<SPTreeNodeInformation>(m => m.IsPrimary == true).FirstOrDefault().WebId;
                                    comparisonDetails.SecondaryWebId = trackerBase.JobInformation.UserToken.Query<SPTreeNodeInformation>(m => (Targeturlbagdata.Any(url => url == m.Url)) && m.IsPrimary == false).FirstOrDefault().WebId;
                                    // Target lists outside inbetweenData2 go to TargetSPSummary
                                    // and those inside it go to TargetSporings; lists are matched
                                    // by title and parent web URL.
                                    comparisonDetails.TargetSPSummary = TargetAllTemplateLists.Where(m => !inbetweenData2.Any(itemx => itemx.Title == m.Title && itemx.ParentWebUrl == m.ParentWebUrl)).ToList();
                                    // Lists whose parent web is one of the collected secondary
                                    // URLs.
                                    comparisonDetails.TargetSporingsAll = TargetAllTemplateLists.Where(m => Targeturlbagdata.Any(url => url == m.ParentWebUrl)).ToList();
                                    comparisonDetails.TargetSporings = TargetAllTemplateLists.Where(m => inbetweenData2.Any(itemx => itemx.Title == m.Title && itemx.ParentWebUrl == m.ParentWebUrl)).ToList();
                                    // True when every list in TargetSporingsAll has an ID match in
                                    // TargetSporings that is absent from SourceSPSummary as it
                                    // stands when this line runs; a list with no such match makes
                                    // it false.
                                    comparisonDetails.Filtered = !comparisonDetails.TargetSporingsAll.Any(m => !comparisonDetails.TargetSporings.Any(itemix => itemix.ID == m.ID && !comparisonDetails.SourceSPSummary.Any(item => item.ID == itemix.ID)));
                                    comparisonDetails.SourceSPSummary = trackerBase.CompareSPSummary.Where(m => !inbetweenData2.Any(itemx => itemx.Title == m.Title && itemx.ParentWebUrl == m.ParentWebUrl)).ToList();
                                    comparisonDetails.SourceSporings = trackerBase.CompareSporings.Where(m => inbetweenData2.Any(itemx => itemx.Title == m.Title && itemx.ParentWebUrl == m.ParentWebUrl)).ToList();
                                    // Source lists whose parent web URL is one of the tracker's
                                    // SourceUrlbagdata entries.
                                    comparisonDetails.SourceSporingsAll = trackerBase.CompareSporingsAll.Where(m => trackerBase.SourceUrlbagdata.Any(url => url == m.ParentWebUrl)).ToList();
                                    comparisonDetails.Lists.Add(comparisonListDetails);
                                    // Each entry carries exactly one ComparisonListDetails, so
                                    // every matched list that passes these checks yields its own
                                    // ComparisonDetails.
                                    trackerBase._compareDetails.Add(comparisonDetails);
                                }
                            }
                            else
                            {
                                // This branch records the list without a column-count check and
                                // fills the summaries differently: TargetSPSummary takes the lists
                                // inside inbetweenData2 rather than those outside it.
                                ComparisonDetails comparisonDetails = new ComparisonDetails();
                                var primaryJobID = trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.IsPrimary).FirstOrDefault().JobId;
                                comparisonDetails.PrimaryWebUrl = trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.JobId == primaryJobID).FirstOrDefault().Url;
                                comparisonDetails.PrimaryWebName = trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.JobId == primaryJobID).FirstOrDefault().Name;
                                comparisonDetails.PrimaryWebTemplate = SPListDataAccess.GetTemplateIdConstantName(trackerBase.UserClientContext.Web.WebTemplateId);
                                comparisonDetails.SecondaryWebUrl = Targeturlbagdata.First();
                                comparisonDetails.SecondaryWebName = trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.Url == Targeturlbagdata.First()).FirstOrDefault().Name;
                                comparisonDetails.SecondaryWebTemplate = SPListDataAccess.GetTemplateIdConstantName(trackerBase.TargetContext.Web.WebTemplateId);
                                comparisonDetails.PrimaryJobStatistics = await DatabaseHelper.DatabaseProvider.StatisticsDataAccess.GetJobStatisticsByJobIdAsync(trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.IsPrimary).FirstOrDefault().JobId);
                                comparisonDetails.SecondaryJobStatistics = await DatabaseHelper.DatabaseProvider.StatisticsDataAccess.GetJobStatisticsByJobIdAsync(trackerBase.JobInformation.UserToken.Nodes.OfType<SPTreeNodeInformation>().Where(m => m.JobId == joinedItem.TargetList.JobId).FirstOrDefault().JobId);
                                comparisonDetails.PrimaryWebId = trackerBase.JobInformation.UserToken.Query<SPTreeNodeInformation>(m => m.IsPrimary == true).FirstOrDefault().WebId;
                                comparisonDetails.SecondaryWebId = trackerBase.JobInformation.UserToken.Query<SPTreeNodeInformation>(m => (Targeturlbagdata.Any(url => url == m.Url)) && m.IsPrimary == false).FirstOrDefault().WebId;
                                comparisonDetails.TargetSPSummary = TargetAllTemplateLists.Where(m => inbetweenData2.Any(itemx => itemx.Title == m.Title && itemx.ParentWebUrl == m.ParentWebUrl)).ToList();
                                comparisonDetails.TargetSporingsAll = TargetAllTemplateLists.Where(m => Targeturlbagdata.Any(url => url == m.ParentWebUrl)).ToList();
                                comparisonDetails.TargetSporings = TargetAllTemplateLists.Where(m => inbetweenData2.Any(itemx => itemx.Title == m.Title && itemx.ParentWebUrl == m.ParentWebUrl)).ToList();
                                comparisonDetails.Filtered = !comparisonDetails.TargetSporingsAll.Any(m => !comparisonDetails.TargetSporings.Any(itemix => itemix.ID == m.ID && !comparisonDetails.SourceSPSummary.Any(item => item.ID == itemix.ID)));
                                // The source summary here is the full source list snapshot, and
                                // SourceSporings is that snapshot narrowed to lists present in
                                // inbetweenData2.
                                comparisonDetails.SourceSPSummary = trackerBase.SourceSbtListInformation;
                                comparisonDetails.SourceSporings = trackerBase.SourceSbtListInformation.Where(m => inbetweenData2.Any(itemx => itemx.Title == m.Title && itemx.ParentWebUrl == m.ParentWebUrl)).ToList();
                                // Keeps the CompareSporingsAll entries whose title and parent web
                                // URL also appear in CompareSPSummary.
                                comparisonDetails.SourceSporingsAll = trackerBase.CompareSporingsAll.Where(m => trackerBase.CompareSPSummary.Any(itemx => itemx.Title == m.Title && itemx.ParentWebUrl == m.ParentWebUrl)).ToList();
                                comparisonDetails.Lists.Add(comparisonListDetails);
                                trackerBase._compareDetails.Add(comparisonDetails);
                            }
                        }
                    }

                }
            }

            /// <summary>
            /// Load only appends to trackerBase._compareDetails and never clears it, so each call
            /// adds another full set of entries to whatever is already there.
            /// </summary>
            public async Task TrackChanges()
            {
                // Tracking changes rebuilds the whole comparison. Nothing from an earlier load is
                // read.
                await Load();
            }
        }
    }
}
