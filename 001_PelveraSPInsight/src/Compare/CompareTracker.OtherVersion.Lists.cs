/*
 * Compares SharePoint lists between a source site and a target site, working through the outer
 * tracker's shared state. Load connects to the access database and pairs each compared list with
 * its queries. It then finds primary source lists with no target counterpart and records them as
 * MissingList rows in the tracker's comparison collections. It also adjusts target tree nodes
 * against item-count thresholds, then sorts the unsaved result sets and drops the matched ones.
 * TrackChanges reads tracker.Connection and the unsaved result sets that Load assigns, compares
 * search tables from the source and target services, and writes change lists and report updates
 * back to the tracker.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        #region ImplementsITracker

        internal partial class AuxiliaryTracker : ITracker, IDisposable
        {
        }

        #endregion
        #region ImplementsITracker

        internal partial class ListTracker : ITracker, IDisposable
        {
            #region Tracker Load Changes

            /// <summary>
            /// Runs one list-comparison pass: connect, load source tree nodes, build per-query list
            /// rows, find unmatched primary lists, append MissingList rows, apply count thresholds
            /// to target tree nodes, then classify and prune the unsaved result sets. It ends by
            /// storing the DetectMissingLists result in tracker.qerr. It throws if the connection
            /// cast fails or if no compared list has any query, since later steps index the first
            /// query.
            /// </summary>
            public async Task Load()
            {
                // Both site URLs go in one list so the connection covers source and target.
                // IsDomainUser is false only when SQL login is requested and the credentials are
                // not a domain user: SqlLogin true with Credentials.IsDomainUser false gives
                // false, and every other combination gives true.
                var sharePointContext = new Pelvera.SPInsight.Core.Models.DataModels.SharePointContext()
                {
                    URLs = new List<string>() { tracker.SourceSiteUrl, tracker.TargetSiteUrl },
                    SqlInstance = tracker.SqlInstance,
                    Credentials = tracker.Credentials,
                    IsDomainUser = !(tracker.SqlLogin && !tracker.Credentials.IsDomainUser),
                    Login = tracker.Credentials.Login,
                    Password = tracker.Credentials.EncodedPassword
                };

                // Connect takes the shared cache by ref, so the tracker's cache field can be
                // replaced here. Every later step reads tracker.Connection; if the cast to
                // PelveraAccessDatabase fails it is null and the Lists access below throws.
                tracker.Connection = new AccessDatabaseFactory().Connect(tracker.InfrastructureDir, sharePointContext, ref tracker._cache, true) as PelveraAccessDatabase;
                // Awaited before any matching, because the steps below read
                // SourceExchange.TreeNodes and SourceExchange.DataInfrastructure.Lists.
                await tracker.SourceExchange.DataInfrastructure.LoadSPTreeNodesInformation();

                // lstList gets one row per pair of compared list and query, or one row for a list
                // with no query. lstQueryData collects every query found, in compared-list order,
                // and its first entry decides the primary job below.
                List<Pelvera.SPInsight.Core.Models.DataModels.List> lstList = new List<Pelvera.SPInsight.Core.Models.DataModels.List>();
                var lstQueryData = new List<Query>();
                tracker.Connection.compareDataModelList.ForEach(lst =>
                {
                    var queryName = "Default View";
                    // A query belongs to a list when its List field equals the list's Title
                    // exactly, so a title that differs only in case gets no queries.
                    var listQueryData = tracker.Connection.Queries.FindAll(query => query.List == lst.Title);
                    if (listQueryData.Count > 0)
                    {
                        // Only the first query with Def "< Form >" and title "Changes View" is
                        // renamed to "System Query". The rename is made on the query object taken
                        // from tracker.Connection.Queries, before the rows below are built, so
                        // those rows already carry the new title.
                        if (listQueryData.Exists(query => query.Def == "< Form >" && query.Title == "Changes View"))
                            listQueryData.Find(query => query.Def == "< Form >" && query.Title == "Changes View").Title = "System Query";
                        lstQueryData.AddRange(listQueryData);
                        listQueryData.ForEach(l =>
                        {
                            // Each query yields a row whose Url is SiteName + "/" + Folder and
                            // whose JobRunDuration holds the query title. A Query_ID of 0 is
                            // stored as JobId -1, the same value used for lists without queries.
                            lstList.Add(new Pelvera.SPInsight.Core.Models.DataModels.List()
                            {
                                ID = lst.List_ID,
                                Url = lst.SiteName + "/" + lst.Folder,
                                ParentWebServletRelativeUrl = lst.Scope,
                                Title = lst.Title,
                                JobId = (l.Query_ID != default(int)) ? l.Query_ID : -1,
                                JobRunDuration = l.Title
                            });
                        });
                    }
                    else
                    {
                        // A list with no queries still gets one row, with JobId -1 and
                        // JobRunDuration "Default View", but it adds nothing to lstQueryData.
                        lstList.Add(new Pelvera.SPInsight.Core.Models.DataModels.List()
                        {
                            ID = lst.List_ID,
                            Url = lst.SiteName + "/" + lst.Folder,
                            ParentWebServletRelativeUrl = lst.Scope,
                            Title = lst.Title,
                            JobId = -1,
                            JobRunDuration = queryName,
                        });
                    }
                });
                // The primary job is the first query's ID, and an empty lstQueryData makes this
                // index throw. When that first ID is 0, every row carries JobId -1 instead, so
                // primaryList comes out empty.
                var primaryJobID = lstQueryData[0].Query_ID;
                // Only rows of the primary job take part in the unmatched check; rows from other
                // queries are left out.
                var primaryList = lstList.FindAll(l => l.JobId == primaryJobID);
                Func<Pelvera.SPInsight.Core.Models.DataModels.List, d.t> selector = lst => new d.t()
                {
                    Title = lst.Title,
                    Url = lst.ParentWebUrl
                };
                Func<Pelvera.SPInsight.Core.Models.DataModels.List, d.t> func2 = lst => new d.t()
                {
                    Id = lst.ID
                };
                // Keeps each primary row that has no counterpart in the target. That means no
                // primary target tree node with the same JobId and title at the same relative URL
                // (SubAreaUrl for DatabaseVersion 9 or lower, WebServerRelativeUrl otherwise). It
                // also means no target list matching its title and ParentWebUrl + "/" +
                // RootFolder, with parent URLs as well above version 9. Finally, no SharePoint
                // Online target list (version 18 or more) may match its title and bare RootFolder.
                // Survivors keep only Title and ParentWebUrl and pass through a HashSet to drop
                // duplicates.
                tracker.PrimaryUnMatchList = new List<d.t>(new HashSet<d.t>(from item in primaryList
                                                                        where !tracker.TargetExchange.DataInfrastructure.TreeNodes.Exists(m => m.IsPrimary && ((m.JobId == item.JobId) && ((((tracker.Credentials.DatabaseVersion <= 9) && (item.ParentWebServletRelativeUrl == m.SubAreaUrl)) && (item.Title == m.Title)) || ((!(tracker.Credentials.DatabaseVersion <= 9) && (item.ParentWebServletRelativeUrl == m.WebServerRelativeUrl)) && (item.Title == m.Title))))) && !tracker.TargetExchange.DataInfrastructure.Lists.Exists(w => w.JobId == primaryJobID && (((tracker.Credentials.DatabaseVersion <= 9) && (item.Title == w.Title)) && (item.Url == (w.ParentWebUrl + "/" + w.RootFolder))) || (((!(tracker.Credentials.DatabaseVersion <= 9) && (item.Title == w.Title)) && ((item.ParentWebUrl == w.ParentWebUrl) && (item.ParentWebServletRelativeUrl == w.ParentWebServletRelativeUrl))) && (item.Url == (w.ParentWebUrl + "/" + w.RootFolder)))) && !tracker.TargetExchange.DataInfrastructure.Lists.Exists(w => ((w.IsSPOnline && (tracker.Credentials.DatabaseVersion >= 18)) && (((tracker.Credentials.DatabaseVersion <= 9) && (item.Title == w.Title)) && (item.Url == w.RootFolder)) || ((w.IsSPOnline && (tracker.Credentials.DatabaseVersion >= 18)) && (((!(tracker.Credentials.DatabaseVersion <= 9) && (item.Title == w.Title)) && (item.ParentWebUrl == w.ParentWebUrl)) && (item.ParentWebServletRelativeUrl == w.ParentWebServletRelativeUrl))) && (item.Url == w.RootFolder)))
                                                                        select new d.t() { Title = item.Title, Url = item.ParentWebUrl }));

                // UnMatchingList starts as the unmatched rows not already in _mapTitleAndUrl,
                // using the equality that Contains applies.
                var UnMatchingList = tracker.PrimaryUnMatchList.FindAll(lstproperty => !tracker._mapTitleAndUrl.Contains(lstproperty));
                // With the content mover enabled and at least one row carrying a non-empty Id,
                // rows present in _mapIds are dropped too; otherwise the list is kept as it is.
                UnMatchingList = (GlobalConfiguration.EnableContentMover && UnMatchingList.Exists(m => m.Id != default(Guid))) ? UnMatchingList.FindAll(lstproperty => !tracker._mapIds.Contains(lstproperty)) : UnMatchingList;
                // Mapped title and URL pairs are also removed by comparing Title and Url field by
                // field, so the outcome does not rest on how Contains compares entries.
                // PrimaryUnMatchList always loses them. UnMatchingList loses them here only when
                // the content mover is off, since that mode filters by Id below.
                foreach (var value in tracker._mapTitleAndUrl)
                {
                    tracker.PrimaryUnMatchList.RemoveAll(lstproperty => (lstproperty.Title == value.Title) && (lstproperty.Url == value.Url));
                    if (!GlobalConfiguration.EnableContentMover)
                        UnMatchingList.RemoveAll(lstproperty => (lstproperty.Title == value.Title) && (lstproperty.Url == value.Url));
                }
                if (GlobalConfiguration.EnableContentMover)
                {
                    // With the content mover on, mappings by Id apply: any row whose Id equals a
                    // mapped Id leaves both lists.
                    foreach (var value in tracker._mapIds)
                    {
                        tracker.PrimaryUnMatchList.RemoveAll(lstproperty => lstproperty.Id == value.Id);
                        UnMatchingList.RemoveAll(lstproperty => lstproperty.Id == value.Id);
                    }
                }
                // Rebuilds PrimaryUnMatchList through a HashSet so it holds no duplicates after
                // the removals.
                tracker.PrimaryUnMatchList = new List<d.t>(new HashSet<d.t>(tracker.PrimaryUnMatchList));
                var leftListExistInRecord = new List<ComparisonDetails>();
                // rightMapping holds the primary target tree nodes of the primary job; both the
                // MissingList filter and the threshold loop below read it.
                var rightMapping = this.tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(m => m.IsPrimary && m.JobId == primaryJobID);
                HashSet<ComparisonDetails> records = new HashSet<ComparisonDetails>();
                // Each Load call drops only the last entry of _unsavedResultSets and of
                // _comparisonDetails before new rows are added; earlier entries stay, and an empty
                // collection is left alone.
                if (tracker._unsavedResultSets.Count > 0)
                    tracker._unsavedResultSets.RemoveAt(tracker._unsavedResultSets.Count - 1);
                if (tracker._comparisonDetails.Count > 0)
                    tracker._comparisonDetails.RemoveAt(tracker._comparisonDetails.Count - 1);
                // For every query, every unmatched row that passes the filter becomes a
                // MissingList row, so one list can be recorded once per query; rows already saved
                // are pruned afterwards.
                lstQueryData.ForEach(query =>
                {
                    // A row qualifies when the target has no primary-job list and no rightMapping
                    // node with its title and parent URL. It also needs no SharePoint Online list
                    // of that title when DatabaseVersion is 18 or more, and a source tree node
                    // with the same title and WebUrl. When the query's TvExecutableStream is 2 and
                    // SkipInterimLists is set, titles starting with "mpm" and ending with
                    // "_ViewInterim", ignoring case, are skipped. Both version tests carry the
                    // same title test, so this holds at every DatabaseVersion.
                    UnMatchingList.FindAll(Name => !tracker.TargetExchange.DataInfrastructure.Lists.Exists(m => (m.JobId == primaryJobID) && (m.Title == Name.Title) && (m.ParentWebUrl == Name.Url)) && !rightMapping.Exists(m => (m.Title == Name.Title) && (m.ParentWebUrl == Name.Url)) && !tracker.TargetExchange.DataInfrastructure.Lists.Exists(m => (m.IsSPOnline && (tracker.Credentials.DatabaseVersion >= 18)) && (m.Title == Name.Title)) && (tracker.SourceExchange.TreeNodes.Exists(m => (m.Title == Name.Title) && (m.WebUrl == Name.Url))) && (query.TvExecutableStream != 2 || !tracker.Credentials.SkipInterimLists || !(((tracker.Credentials.DatabaseVersion >= 15) && (Name.Title.StartsWith("mpm", StringComparison.InvariantCultureIgnoreCase) && Name.Title.EndsWith("_ViewInterim", StringComparison.InvariantCultureIgnoreCase))) || ((tracker.Credentials.DatabaseVersion <= 14) && (Name.Title.StartsWith("mpm", StringComparison.InvariantCultureIgnoreCase) && Name.Title.EndsWith("_ViewInterim", StringComparison.InvariantCultureIgnoreCase)))))).ForEach(outerItem =>
                    {
                        // The source list for this query is the one with the same title and parent
                        // URL whose JobId is this query's ID. If none exists, SourcePrimary and
                        // CTID fall back to string.Empty and Guid.Empty.
                        var innerList = this.tracker.SourceExchange.DataInfrastructure.Lists.FindAll(
                            l => l.Title == outerItem.Title && l.ParentWebUrl == outerItem.Url);
                        var innerItem = innerList.Find(l => l.JobId == query.Query_ID);
                        var rightItemTmp = rightMapping.Find(m => m.Title == outerItem.Title && m.ParentWebUrl == outerItem.Url);
                        // For DatabaseVersion 9 or lower, TargetUrl replaces the last URL segment
                        // with the query's Def page: Url "/sites/a/Lists" with Def "AllItems"
                        // gives "/sites/a/AllItems.aspx". A Url without '/' makes LastIndexOf
                        // return -1 and Substring throw. Newer versions leave TargetUrl null and
                        // set IsPrimary. Every row is tagged with the primary job, not the query's
                        // own ID.
                        tracker._comparisonDetails.Add(new ComparisonDetails()
                        {
                            ListTitle = outerItem.Title,
                            SourceUrl = outerItem.Url,
                            SourcePrimary = innerItem?.ParentWebServletRelativeUrl ?? string.Empty,
                            CTID = innerItem?.ID ?? Guid.Empty,
                            TargetPrimary = rightItemTmp?.SubAreaUrl ?? string.Empty,
                            TargetTVID = rightItemTmp?.SubAreaTemplateId ?? Guid.Empty,
                            TargetUrl = (tracker.Credentials.DatabaseVersion <= 9) ? (outerItem.Url.Substring(0, outerItem.Url.LastIndexOf('/')) + "/" + query.Def + ".aspx") : (null),
                            IsPrimary = !(tracker.Credentials.DatabaseVersion <= 9),
                            ContainerAction = "MissingList",
                            JobId = primaryJobID,
                            TargetExists = false
                        });
                        // records takes the same object just appended to _comparisonDetails, so
                        // both collections refer to it.
                        records.Add(tracker._comparisonDetails[tracker._comparisonDetails.Count - 1]);
                    });
                });
                // Rows already present in _unsavedResultSets with the same ListTitle, SourceUrl
                // and TargetUrl are dropped, so a saved missing list is not added again;
                // _comparisonDetails still keeps them.
                records.RemoveWhere(l =>
                {
                    return tracker._unsavedResultSets.Exists(r => r.ListTitle == l.ListTitle && r.SourceUrl == l.SourceUrl && r.TargetUrl == l.TargetUrl);
                });
                tracker._unsavedResultSets.AddRange(records);
                // MergeInto runs after the new MissingList rows are added, so it receives the full
                // unsaved set.
                tracker.TargetExchange.DataInfrastructure.treeNodes.MergeInto(tracker._unsavedResultSets);
                int oldViewListCount = 0;
                List<Pelvera.SPInsight.Core.SPTreeNodeInformation> lstSparseList = new List<Pelvera.SPInsight.Core.SPTreeNodeInformation>();
                // sources holds the primary source tree nodes of the primary job, matched against
                // each target below.
                var sources = tracker.SourceExchange.TreeNodes.FindAll(m => m.IsPrimary && m.JobId == primaryJobID);
                // Targets come from rightMapping, skipping titles that start with
                // "DocTemplMetaStore_" in any case.
                foreach (var target in rightMapping.FindAll(m => m.IsPrimary && m.JobId == primaryJobID).FindAll(m => !m.Title.StartsWith("DocTemplMetaStore_", StringComparison.InvariantCultureIgnoreCase)))
                {
                    // Source and target pair up by title plus a version-dependent URL: SubAreaUrl
                    // when DatabaseVersion is 9 or lower, WebServerRelativeUrl when it is 14 or
                    // more. A DatabaseVersion from 10 to 13 satisfies neither branch, so such
                    // targets are skipped.
                    if (sources.Exists(m => (m.Title == target.Title) && ((tracker.Credentials.DatabaseVersion <= 9 && m.SubAreaUrl == target.SubAreaUrl) || (tracker.Credentials.DatabaseVersion >= 14 && m.WebServerRelativeUrl == target.WebServerRelativeUrl))))
                    {
                        var lst = new List<Query>();
                        var data_mvi = sources.Find(m => (m.Title == target.Title) && ((tracker.Credentials.DatabaseVersion <= 9 && m.SubAreaUrl == target.SubAreaUrl) || (tracker.Credentials.DatabaseVersion >= 14 && m.WebServerRelativeUrl == target.WebServerRelativeUrl)));
                        // Only queries whose TV_ID equals the source node's SubAreaTemplateId are
                        // kept, and the next filter also requires it to equal the target's, so
                        // work happens only when both sides share one template ID.
                        lst.AddRange(lstQueryData.FindAll(q => q.TV_ID == data_mvi.SubAreaTemplateId));
                        if (lst.Count > 0)
                        {
                            var data_smvi = target;
                            lst.FindAll(q => q.TV_ID == data_smvi.SubAreaTemplateId).ForEach(smvi =>
                            {
                                // The nodes checked are these matches, or, when there are none,
                                // the primary-job nodes from rightMapping with the same title and
                                // SubAreaUrl.
                                var tItemCount = tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(
                                        m => m.IsPrimary && m.JobId == primaryJobID && 
                                        m.Title == target.Title && 
                                        (tracker.Credentials.DatabaseVersion <= 9 && 
                                        m.SubAreaUrl == target.SubAreaUrl) || (tracker.Credentials.DatabaseVersion >= 14 && m.WebServerRelativeUrl == target.WebServerRelativeUrl));
                                (tItemCount.Count > 0 ? tItemCount : rightMapping.FindAll(m => m.IsPrimary && m.JobId == primaryJobID && m.Title == target.Title && m.SubAreaUrl == target.SubAreaUrl)).ForEach(item =>
                                {
                                    // The empty first branch skips a node unless one threshold
                                    // case holds. The first case is version 9 or lower, Version up
                                    // to 13, and more source sub-areas. The second is version 9 or
                                    // lower, Version 13 or more, more source items, and at least
                                    // 265 (250 + 15) target sub-areas. The third is version 14 or
                                    // more, more source items, and at least 250 target items.
                                    // int.Parse throws on a non-numeric Version, but it is reached
                                    // only when DatabaseVersion is 9 or lower.
                                    if (!((tracker.Credentials.DatabaseVersion <= 9 && int.Parse(tracker.Credentials.Version) <= 13 && data_mvi.SubAreaCount > item.SubAreaCount)
                                            || (tracker.Credentials.DatabaseVersion <= 9 && int.Parse(tracker.Credentials.Version) >= 13 && data_mvi.ItemCount > item.ItemCount && item.SubAreaCount >= 250 + 15) || (tracker.Credentials.DatabaseVersion >= 14 && data_mvi.ItemCount > item.ItemCount && item.ItemCount >= 250)))
                                    {
                                    }
                                    else if ((tracker.Credentials.DatabaseVersion <= 9 && int.Parse(tracker.Credentials.Version) <= 13 && data_mvi.SubAreaCount < item.SubAreaCount) || (item.SubAreaUrl == null))
                                    {
                                        // Here the flag is raised only when the source has fewer
                                        // sub-areas than the target and at least 265 more items: a
                                        // source of 1,000 items against a target of 700 differs by
                                        // 300, which is enough.
                                        if ((tracker.Credentials.DatabaseVersion <= 9 && int.Parse(tracker.Credentials.Version) <= 13 && data_mvi.SubAreaCount < item.SubAreaCount) && data_mvi.ItemCount - item.ItemCount >= 250 + 15)
                                        {
                                            tracker._bExceedThreshold = true;
                                            // Removal covers the non-primary nodes with the same
                                            // title and SubAreaUrl in the primary job; the primary
                                            // node itself stays.
                                            tracker.TargetExchange.DataInfrastructure.treeNodes.RemoveAll(m => (m.Title == target.Title)
                                                && (m.SubAreaUrl == target.SubAreaUrl)
                                                && !m.IsPrimary && m.JobId == primaryJobID);
                                        }

                                    }
                                    else if (tracker.Credentials.DatabaseVersion <= 9 && int.Parse(tracker.Credentials.Version) <= 13 && data_mvi.SubAreaCount > item.SubAreaCount)
                                    {
                                        // With more source sub-areas on an old version, the first
                                        // matching primary node gets the source ItemCount as its
                                        // SubAreaCount. This happens only when more than one such
                                        // node exists; a single match is left as it is.
                                        var totalItemCount = tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(
                                            m => m.IsPrimary && m.JobId == primaryJobID && m.Title == target.Title && m.SubAreaUrl == target.SubAreaUrl).Count;
                                        if (totalItemCount > 1)
                                        {
                                            var finditem = tracker.TargetExchange.DataInfrastructure.TreeNodes.Find(m => m.IsPrimary && m.JobId == primaryJobID && m.Title == target.Title && m.SubAreaUrl == target.SubAreaUrl);
                                            // finditem comes from TreeNodes, and the same node is
                                            // then located in treeNodes by Equals before its count
                                            // is changed.
                                            tracker.TargetExchange.DataInfrastructure.treeNodes.Find(m => m.Equals(finditem)).SubAreaCount = data_mvi.ItemCount;
                                        }
                                    }
                                    else if (tracker.Credentials.DatabaseVersion >= 14 && data_mvi.ItemCount > item.ItemCount)
                                    {
                                        {
                                            // Reached only through the third threshold case, since
                                            // the first two need DatabaseVersion 9 or lower. A
                                            // source of 400 items against a target of 300 sets the
                                            // flag and removes the non-primary nodes of that
                                            // title. A target of 200 items fails the 250 guard, so
                                            // nothing changes.
                                            tracker._bExceedThreshold = true;
                                            tracker.TargetExchange.DataInfrastructure.treeNodes.RemoveAll(m => (m.Title == target.Title) && (m.SubAreaUrl == target.SubAreaUrl) && !m.IsPrimary && m.JobId == primaryJobID);
                                        }
                                    }
                                });
                            }
                            );
                        }
                    }
                }
                // Result rows of the primary job are sorted by ContainerAction, ItemAction and
                // ItemsActionReason. NonExistTarget rows go to fails when items are OK,
                // ContentMismatch or Exceed with reason "NA", or in any non-OK or OK item state
                // with another reason. StatusMismatch rows go to fails only with a reason other
                // than "NA" and items that are OK, ContentMismatch or Exceed.
                var fails = tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "NonExistTarget" && m.ItemAction == "OK") && m.ItemsActionReason == "NA" && m.JobId == primaryJobID);
                fails.AddRange(tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "NonExistTarget") && (m.ItemAction == "ContentMismatch" || m.ItemAction == "Exceed") && m.ItemsActionReason == "NA" && m.JobId == primaryJobID));
                fails.AddRange(tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "NonExistTarget" && m.ItemAction == "OK") && m.ItemsActionReason != "NA" && m.JobId == primaryJobID));
                fails.AddRange(tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "NonExistTarget" && m.ItemAction != "OK") && m.ItemsActionReason != "NA" && m.JobId == primaryJobID));
                fails.AddRange(tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "StatusMismatch" && m.ItemAction == "OK") && m.ItemsActionReason != "NA" && m.JobId == primaryJobID));
                fails.AddRange(tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "StatusMismatch") && (m.ItemAction == "ContentMismatch" || m.ItemAction == "Exceed") && m.ItemsActionReason != "NA" && m.JobId == primaryJobID));
                // Rows with OK items and reason "NA" count as complete matches when
                // ContainerAction is StatusMismatch, FormMismatch or OK. For example, a
                // StatusMismatch row with OK items is complete with reason "NA" but a failure with
                // any other reason.
                var complete_match = tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "StatusMismatch" && m.ItemAction == "OK") && m.ItemsActionReason == "NA" && m.JobId == primaryJobID);
                complete_match.AddRange(tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "FormMismatch" && m.ItemAction == "OK") && m.ItemsActionReason == "NA" && m.JobId == primaryJobID));
                complete_match.AddRange(tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "OK" && m.ItemAction == "OK") && m.ItemsActionReason == "NA" && m.JobId == primaryJobID));
                // Incomplete matches are FormMismatch rows whose items are OK, ContentMismatch or
                // Exceed, and OK/OK rows, in each case with a reason other than "NA".
                var incomplete_match = tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "FormMismatch" && m.ItemAction == "OK") && m.ItemsActionReason != "NA" && m.JobId == primaryJobID);
                incomplete_match.AddRange(tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "FormMismatch") && (m.ItemAction == "ContentMismatch" || m.ItemAction == "Exceed") && m.ItemsActionReason != "NA" && m.JobId == primaryJobID));
                incomplete_match.AddRange(tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "OK" && m.ItemAction == "OK") && m.ItemsActionReason != "NA" && m.JobId == primaryJobID));
                // Secondary-list rows are gathered from every job, but only the first one
                // belonging to the primary job is added to fails; Find yields null when none
                // belongs to it.
                var secondarylists = tracker._unsavedResultSets.FindAll(m => (m.ContainerAction == "SecondaryList" && m.ItemAction == "NA") && m.ItemsActionReason == "NA");
                if (secondarylists.Count != 0)
                    fails.Add(secondarylists.Find(m => m.JobId == primaryJobID));
                // Complete and incomplete matches leave the unsaved set, so only failures and rows
                // that fit no group remain for DetectMissingLists and for TrackChanges.
                tracker._unsavedResultSets.RemoveWhere(m => complete_match.Contains(m));
                tracker._unsavedResultSets.RemoveWhere(m => incomplete_match.Contains(m));
                tracker.qerr = to.DetectMissingLists(tracker._unsavedResultSets, lstQueryData);

                #endregion
            }

            /// <summary>
            /// Compares search data for specific tree-node entries between the source and target
            /// services and turns differences into tracker.LstChanges, tracker.ehf and report
            /// updates. It reads tracker.Connection and _unsavedResultSets. Errors for one target
            /// are logged, and the loop moves on to the next target.
            /// </summary>
            public async Task TrackChanges()
            {
                // Here the primary job is the first compared list's List_ID, not a query ID as in
                // Load; an empty compareDataModelList makes this index throw.
                var primaryJobID = tracker.Connection.compareDataModelList[0].List_ID;
                HashSet<ComparisonDetails> comparisonDetails;
                // With SkipInterimLists set, comparisonDetails is what HTotalLists returns;
                // otherwise it is the unsaved set itself, not a copy.
                comparisonDetails = (tracker.Credentials.SkipInterimLists == true) ? HTotalLists(tracker._unsavedResultSets, tracker.TargetTreeNodes) : (tracker._unsavedResultSets);
                var Listids = comparisonDetails.Select(w => w.CTID).ToList();
                var trains = tracker.Connection.ListTrains.FindAll(m => Listids.Contains(m.List_ID));
                // sourceChanges is built from the connection's fields, views, folders and trains
                // and passed to DetectIndividualChanges for each target.
                var sourceChanges = GetIndividualChanges(tracker.Connection.ListFields, tracker.Connection.Views, tracker.Connection.Folders, tracker.Connection.ListTrains, out int? primaryJobId);
                #region Tracking
                var sourceListFormChanges = tracker.Connection.ListForms;
                var sourceQueryChanges = tracker.Connection.Queries;
                TString[] cSource;
                List<TString> unMatchingList;
                TString[] cTarget;
                // SetSPData runs on the last service in CurrServ before any query, and SetPrimData
                // runs on it only after the source loop. The queries go through CurrServ[2], so
                // CurrServ needs at least three entries or the index throws.
                await tracker.CurrServ[tracker.CurrServ.Count - 1].SetSPData(true, true, false, false, null, true, primaryJobID, null);
                // Only primary source nodes of the job with this exact title are queried. The
                // enumerator is walked by hand and disposed in finally, which matches what foreach
                // does.
                var enumerator = tracker.SourceExchange.TreeNodes.FindAll(m => m.IsPrimary && m.JobId == primaryJobID).FindAll(a => a.Title == "DocTemplMetaStore_c1a3bab590ab41f2a985d2bc880694df").GetEnumerator();
                try
                {
                    for (; enumerator.MoveNext(); )
                    {
                        Pelvera.SPInsight.Core.SPTreeNodeInformation data0 = enumerator.Current;
                        // Each request carries the node's template ID, title, SubAreaUrl and the
                        // database version. It is awaited before the next one starts, so requests
                        // run one at a time.
                        var query = new Pelvera.SPInsight.Core.Models.DataModels.SearchQueryRequest()
                        {
                            TVID = data0.SubAreaTemplateId,
                            Title = data0.Title,
                            URL = data0.SubAreaUrl,
                            SharePointVersion = tracker.Credentials.DatabaseVersion
                        };
                        var process = await tracker.CurrServ[2].QueryData(query);
                    }
                }
                finally
                {
                    enumerator.Dispose();
                }
                await tracker.CurrServ[tracker.CurrServ.Count - 1].SetPrimData(primaryJobID, tracker.CurrServ[tracker.CurrServ.Count - 1].SiteWeb, tracker.Connection, tracker.Files);
                // Each target request with that title is paired with the source request of the
                // same TVID; a target without one is skipped.
                tracker.CurrServ[tracker.CurrServ.Count - 1].ProSearchRequest.FindAll(m => m.Title == "DocTemplMetaStore_c1a3bab590ab41f2a985d2bc880694df").ForEach(target =>
                {
                    ErrorEnumerator err = null;
                    bool errored = false;
                    var src = tracker.SrcServ.ProSearchRequest.Find(m => m.TVID == target.TVID);
                    if (src != null)
                    {
                        // The root segment is the text up to the second '/', for example
                        // "/sites/x/y" gives "/sites". If there is no second slash, IndexOf
                        // returns -1 and Substring throws; the catch-all below then logs that.
                        var sourceRootFolderPrimary = src.URL.Substring(0, src.URL.IndexOf('/', 1));
                        var targetRootFolderPrimary = target.URL.Substring(0, target.URL.IndexOf('/', 1));
                        // targetItem is the first target tree node of the primary job whose
                        // TreeNodeIdentity equals the request's TVID, or null when there is none.
                        var targetNodes = tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(m => m.TreeNodeIdentity == target.TVID && m.JobId == primaryJobID);
                        var targetItem = (targetNodes.Count != 0) ? targetNodes.Find(m => m.JobId == primaryJobID) : null;
                        try
                        {
                            // The detailed check runs only under four conditions. Both titles must
                            // match and a target node must exist. Its WebServerRelativeUrl must be
                            // null, or the two root segments must agree, or the target root must
                            // be empty. The source table must have rows. Anything else takes the
                            // table comparison in the else branch.
                            if ((target.Title == src.Title && targetItem != null && (targetItem.WebServerRelativeUrl == null || targetRootFolderPrimary == sourceRootFolderPrimary || targetRootFolderPrimary == "") && src.ProSearch.data.table.HasRows()))
                            {
                                FaultEstimator qerr;
                                try
                                {
                                    // DetectIndividualChanges returns the error result for this
                                    // pair, and its out value becomes tracker.ehf, replacing the
                                    // value left by the previous target.
                                    err = this.DetectIndividualChanges(target, src, sourceChanges, target.ProSearch.data.table, src.ProSearch.data.table, comparisonDetails, this.TargetTreeNodes, out qerr);
                                    tracker.ehf = qerr;
                                    // With _switchDataView set, every source request of the same
                                    // title is reported against every primary target node of the
                                    // same title. Otherwise the same updates run only when
                                    // primaryJobID is zero or more. The paired blocks below follow
                                    // the same rule.
                                    if (tracker._switchDataView == true)
                                    {
                                        tracker.SrcServ.ProSearchRequest.FindAll(m => m.Title == src.Title).ForEach(searchRC =>
                                        {
                                            tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(m => m.IsPrimary && m.JobId == primaryJobID && m.Title == target.Title).ForEach(targetRC =>
                                            {
                                                this.UpdateComparisonReportDetailsHandler(searchRC, targetRC, err, true);
                                            });
                                        });
                                    }
                                    else if (primaryJobID > -1)
                                    {
                                        tracker.SrcServ.ProSearchRequest.FindAll(m => m.Title == src.Title).ForEach(searchRC =>
                                        {
                                            tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(m => m.IsPrimary && m.JobId == primaryJobID && m.Title == target.Title).ForEach(targetRC =>
                                            {
                                                this.UpdateComparisonReportDetailsHandler(searchRC, targetRC, err, true);
                                            });
                                        });
                                    }
                                }
                                catch (FieldException FieldEx)
                                {
                                    // The shared locals are cleared before the error fields are
                                    // processed.
                                    cSource = null;
                                    unMatchingList = null;
                                    // An error-field entry whose mColumn2 is not -1 is enough to
                                    // make Exists true and take the first path; the rest of the
                                    // test matters only for entries with mColumn2 of -1.
                                    if ((((FieldEx.IErrorField != null && FieldEx.IErrorField.Count >= 1) && (FieldEx.IErrorField.Exists(ex => (ex.Value.mColumn2 == -1 && !(int.Parse(tracker.Credentials.Version) <= 13 && tracker.Credentials.DatabaseVersion <= 9 && unMatchingList.Exists(Name => Name == null))) == false)))))
                                    {
                                        // On this path the error fields are processed with the
                                        // extra true argument, cTarget is appended to LstChanges,
                                        // and err is cleared, so the report updates below get no
                                        // error object.
                                        var processor = new ProcessServiceRequest(tracker.SrcServ.SiteUrl, tracker.CurrServ[2].SiteWeb);
                                        processor.SetPrimData(primaryJobID, tracker.ODBCCx, tracker.Connection, tracker.Files);
                                        processor.ProcessExceptedObjectsData(FieldEx.IErrorField, tracker.Connection.ListFields, target, src, comparisonDetails, tracker.TargetTreeNodes, true, out cTarget);
                                        tracker.LstChanges.AddRange(cTarget.ToList());
                                        tracker.ehf = unMatchingList;
                                        errored = true;
                                        err = null;
                                    }
                                    else
                                    {
                                        // On the other path the error fields go through the
                                        // overload without the flag, and cSource is appended to
                                        // LstChanges. The single error then becomes both err and
                                        // ehf. The ehf cast throws InvalidCastException when that
                                        // error is not a DataTable, and the outer catch logs it.
                                        errored = true;
                                        {

                                            var processor = new ProcessServiceRequest(tracker.SrcServ.SiteUrl, tracker.CurrServ[2].SiteWeb);
                                            processor.SetPrimData(primaryJobID, tracker.ODBCCx, tracker.Connection, tracker.Files);
                                            processor.ProcessExceptedObjectsData(FieldEx.IErrorField, tracker.Connection.ListFields, target, src, comparisonDetails, tracker.TargetTreeNodes, out cSource);
                                            tracker.LstChanges.AddRange(cSource.ToList());
                                        }
                                        err = FieldEx.ISingleError as ErrorEnumerator;
                                        tracker.ehf = (System.Data.DataTable)FieldEx.ISingleError;
                                    }
                                    // Reports are updated after either path, with whatever err
                                    // that path left.
                                    if (tracker._switchDataView == true)
                                    {
                                        tracker.SrcServ.ProSearchRequest.FindAll(m => m.Title == src.Title).ForEach(searchRC =>
                                        {
                                            tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(m => m.IsPrimary && m.JobId == primaryJobID && m.Title == target.Title).ForEach(targetRC =>
                                            {
                                                this.UpdateComparisonReportDetailsHandler(searchRC, targetRC, err, true);
                                            });
                                        });
                                    }
                                    else if (primaryJobID > -1)
                                    {
                                        tracker.SrcServ.ProSearchRequest.FindAll(m => m.Title == src.Title).ForEach(searchRC =>
                                        {
                                            tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(m => m.IsPrimary && m.JobId == primaryJobID && m.Title == target.Title).ForEach(targetRC =>
                                            {
                                                this.UpdateComparisonReportDetailsHandler(searchRC, targetRC, err, true);
                                            });
                                        });
                                    }

                                }
                            }
                            else
                            {
                                var query = default(Pelvera.SPInsight.Core.Models.DataModels.SearchQueryRequest);
                                var collectDataTask = Task.Factory.StartNew(new Func<Task>(() => tracker.CurrServ[2].QueryData(query)));
                                if (collectDataTask.IsFaulted && collectDataTask.Exception != null)
                                {
                                    throw collectDataTask.Exception;
                                }

                                if (errored == true)
                                {
                                    var processor = new ProcessServiceRequest(tracker.SrcServ.SiteUrl, tracker.CurrServ[2].SiteWeb);
                                    processor.SetPrimData(primaryJobID, tracker.ODBCCx, tracker.Connection, tracker.Files);
                                    processor.ProcessExceptedObjectsData(null, tracker.Connection.ListFields, target, src, comparisonDetails, tracker.TargetTreeNodes, true);
                                }

                                // Tables are compared through ArrayToString(true). Any difference
                                // builds mismatch entries, while equal tables go to the else
                                // branch that resets LstChanges.
                                if (target.ProSearch.data.table.ArrayToString(true) != src.ProSearch.data.table.ArrayToString(true))
                                {
                                    var add_mismatch = default(TString);
                                    if (target.Title == "Parts")
                                    {
                                        add_mismatch.inameDisplay = "Category";
                                    }
                                    if (target.Title == "Products")
                                    {
                                        add_mismatch.inameDisplay = "Category";
                                    }
                                    string diff = string.Empty;
                                    string diff_line = "";
                                    // Walks the target's first-row lines and reads the source line
                                    // at the same index, so a source row with fewer lines makes
                                    // the index throw and the outer catch logs it.
                                    for (int h = 0; h < target.ProSearch.data.table.Rows[0].Fields.array.Lines.Count; h++)
                                    {
                                        // parity labels the line by FieldName, adding " - " and
                                        // the display name when the two differ: FieldName "Title"
                                        // with display "Name" gives "Title - Name".
                                        string parity = target.ProSearch.data.table.Rows[0].Fields.array.Lines[h].FieldName;
                                        if (parity != target.ProSearch.data.table.Rows[0].Fields.array.Lines[h].inameDisplay)
                                        {
                                            parity += $" - {target.ProSearch.data.table.Rows[0].Fields.array.Lines[h].inameDisplay}";
                                        }
                                        if (src.ProSearch.data.table.Rows[0].Fields.array.Lines[h].FieldName != src.ProSearch.data.table.Rows[0].Fields.array.Lines[h].inameDisplay)
                                        {
                                            diff += $" - {src.ProSearch.data.table.Rows[0].Fields.array.Lines[h].inameDisplay}";
                                        }
                                        // Only the first six lines (indexes 0 to 5) can enter
                                        // diff_line. A line enters only when the two titles differ
                                        // and its field name or value differs, and each label is
                                        // followed by '|'.
                                        if (h < 6)
                                        {
                                            if ((target.ProSearch.data.table.Rows[0].Fields.array.Lines[h].FieldName != src.ProSearch.data.table.Rows[0].Fields.array.Lines[h].FieldName
                                                || target.ProSearch.data.table.Rows[0].Fields.array.Lines[h].FieldAsString != src.ProSearch.data.table.Rows[0].Fields.array.Lines[h].FieldAsString)
                                                && target.Title != src.Title)
                                            {
                                                diff_line += $"{parity}|";
                                            }
                                        }

                                    }
                                    // qline is set to 0xffff (65535) before the checks below.
                                    target.ProSearch.data.table.Rows[0].Fields.qline = 0xffff;
                                    // For "Parts" or "Products", a different line count on the two
                                    // sides skips this block; every other title takes it.
                                    if (!(target.Title == "Parts" && src.ProSearch.data.table.Rows[0].Fields.array.Lines.Count != target.ProSearch.data.table.Rows[0].Fields.array.Lines.Count) && !(target.Title == "Products" && src.ProSearch.data.table.Rows[0].Fields.array.Lines.Count != target.ProSearch.data.table.Rows[0].Fields.array.Lines.Count))
                                    {
                                        // A non-empty diff_line loses trailing whitespace and then
                                        // trailing '|', so "Title - Name|Status|" becomes "Title -
                                        // Name|Status". An empty diff_line is replaced by "Title".
                                        if (!string.IsNullOrEmpty(diff_line))
                                        {
                                            target.ProSearch.data.table.Rows[0].Fields.qline = 0xffff;
                                            diff_line = diff_line.TrimEnd();
                                            diff_line = diff_line.TrimEnd('|');

                                        }
                                        else { diff_line = "Title"; }
                                        // LstChanges is replaced, not appended. It gets an Items
                                        // entry for the title change (columnError 5) and a Status
                                        // entry for the SubAreaCount change (columnError 60) that
                                        // carries diff_line as its errored fields.
                                        tracker.LstChanges = new List<TValueStatus>() {
                                    new TValueStatus(){ name = "Items", oldvalue = src.Title, newvalue = target.Title, status = "Modified", columnError = 5},
                                    new TValueStatus() { name = "Status", oldvalue = src.SubAreaCount.ToString(), newvalue = target.SubAreaCount.ToString(), status = "Modified", columnError = 60, erroredFields = diff_line}
                                };

                                        tracker.ehf = to.GetErrorFields(tracker.LstChanges);
                                    }
                                    else if (target.ProSearch.data.table.Rows[0].Fields.array.Lines.Count == src.ProSearch.data.table.Rows[0].Fields.array.Lines.Count && target.ProSearch.data.table.Rows[0].Fields.array.Lines.Exists(m => m.FieldName == "DocumentType"))
                                    {
                                        TableLine finditem = null, findsourceitem = null;
                                        int colError = 0;
                                        if (!string.IsNullOrEmpty(diff_line))
                                        {
                                            diff_line = diff_line.TrimEnd();
                                            diff_line = diff_line.TrimEnd('|');
                                        }
                                        target.ProSearch.data.table.Rows[0].Fields.array.Lines.ForEach(line =>
                                        {
                                            findsourceitem = src.ProSearch.data.table.Rows[0].Fields.array.Lines.Find(m => m.Table_Line_NUM == line.Table_Line_NUM);
                                            colError++;
                                            finditem = target.ProSearch.data.table.Rows[0].Fields.array.Lines.Find(m => m.Table_Line_NUM == line.Table_Line_NUM && (m.FieldName == findsourceitem.FieldName) && (m.inameDisplay == findsourceitem.inameDisplay));
                                            if (finditem?.FieldAsString != findsourceitem?.FieldAsString)
                                            {
                                                target.ProSearch.data.table.Rows[0].Fields.qline = 3;
                                            }
                                        });
                                        tracker.LstChanges = new List<TValueStatus>() {
                                               new TValueStatus() { name = "Items", oldvalue = src.Title, newvalue = target.Title, status = "Modified", columnError = 5},
                                               new TValueStatus() { name = "Category", oldvalue = findsourceitem?.FieldAsString, newvalue = finditem?.FieldAsString, status = "Modified", columnError = target.ProSearch.data.table.Rows[0].Fields.qline, erroredFields = diff_line},
                                               new TValueStatus() { name = "Status", oldvalue = src.SubAreaCount.ToString(), newvalue = target.SubAreaCount.ToString(), status = "Modified", columnError = 60, erroredFields = diff_line}
                                           };
                                        tracker.ehf = to.GetErrorFields(tracker.LstChanges);
                                    }
                                    // Unlike the detailed path, these updates match source
                                    // requests by URL and target nodes by WebServerRelativeUrl
                                    // equal to the request URL, and they pass false as the last
                                    // argument.
                                    if (tracker._switchDataView == true)
                                    {

                                        tracker.SrcServ.ProSearchRequest.FindAll(m => m.URL == src.URL).ForEach(searchRC =>
                                        {
                                            tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(m => m.IsPrimary && m.JobId == primaryJobID && m.WebServerRelativeUrl == target.URL).ForEach(targetRC =>
                                            {
                                                this.UpdateComparisonReportDetailsHandler(searchRC, targetRC, err, false);
                                            });
                                        });


                                    }
                                    else if (primaryJobID > -1)
                                    {
                                        tracker.SrcServ.ProSearchRequest.FindAll(m => m.URL == src.URL).ForEach(searchRC =>
                                        {
                                            tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(m => m.IsPrimary && m.JobId == primaryJobID && m.WebServerRelativeUrl == target.URL).ForEach(targetRC =>
                                            {
                                                this.UpdateComparisonReportDetailsHandler(searchRC, targetRC, err, false);
                                            });
                                        });
                                    }
                                }
                                else
                                {
                                    // Equal tables clear LstChanges to an empty list and derive
                                    // ehf from it, so nothing from the previous target is carried
                                    // into this one.
                                    unMatchingList = null;
                                    tracker.LstChanges = new List<TValueStatus>();
                                    tracker.ehf = to.GetErrorFields(tracker.LstChanges);
                                    var sets = new Dictionary<string, RecordValueList>();
                                    var leftset = new PValueList<TValueStatus>()
                                    {
                                        { "Title", target.ProSearch.data.table.Rows[0].Fields.array.Lines.Find((tl) => tl.Table_Line_NUM == 1).FieldAsString},
                                        {
                                            "URL (target)",
                                            target.ProSearch.data.table.Rows[0].Fields.array.Lines.Find((tl) => tl.Table_Line_NUM == 2).FieldAsString
                                        },
                                        {
                                            "URL (source)",
                                            src.ProSearch.data.table.Rows[0].Fields.array.Lines.Find((tl) => tl.Table_Line_NUM == 2).FieldAsString
                                        },
                                        { "Status (target)", target.ProSearch.data.table.Rows[0].Fields.array.Lines.Find((tl) => tl.Table_Line_NUM == 3).FieldAsString},
                                        { "Status (source)", src.ProSearch.data.table.Rows[0].Fields.array.Lines.Find((tl) => tl.Table_Line_NUM == 3).FieldAsString},
                                        { "Item Count (target)", target.ProSearch.data.table.Rows[0].Fields.array.Lines.Find((tl) => tl.Table_Line_NUM == 4).FieldAsString},
                                        { "Item Count (source)", src.ProSearch.data.table.Rows[0].Fields.array.Lines.Find((tl) => tl.Table_Line_NUM == 4).FieldAsString},
                                        { "ListExists (target)", target.ProSearch.data.table.Rows[0].Fields.array.Lines.Find((tl) => tl.Table_Line_NUM == 5).FieldAsString},
                                        { "ListExists (source)", src.ProSearch.data.table.Rows[0].Fields.array.Lines.Find((tl) => tl.Table_Line_NUM == 5).FieldAsString}
                                    };
                                    // Report updates here match by URL as in the mismatch case,
                                    // but they pass true as the last argument.
                                    if (tracker._switchDataView == true)
                                    {
                                        tracker.SrcServ.ProSearchRequest.FindAll(m => m.URL == src.URL).ForEach(searchRC =>
                                        {
                                            tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(m => m.IsPrimary && m.JobId == primaryJobID && m.WebServerRelativeUrl == target.URL).ForEach(targetRC =>
                                            {
                                                this.UpdateComparisonReportDetailsHandler(searchRC, targetRC, err, true);
                                            });
                                        });
                                    }
                                    else if (primaryJobID > -1)
                                    {
                                        tracker.SrcServ.ProSearchRequest.FindAll(m => m.URL == src.URL).ForEach(searchRC =>
                                        {
                                            tracker.TargetExchange.DataInfrastructure.TreeNodes.FindAll(m => m.IsPrimary && m.JobId == primaryJobID && m.WebServerRelativeUrl == target.URL).ForEach(targetRC =>
                                            {
                                                this.UpdateComparisonReportDetailsHandler(searchRC, targetRC, err, true);
                                            });
                                        });
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any exception for this target, including one raised while handling a
                            // FieldException, is logged under "TrackBase" and "TrackChanges()",
                            // and ForEach continues with the next target.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "TrackChanges()", ex);
                        }
                        finally
                        {
                            // These locals are declared outside the lambda and shared by all
                            // targets, so clearing them keeps one target's values from reaching
                            // the next.
                            cSource = null;
                            unMatchingList = null;
                            cTarget = null;
                        }
                    }
                }
                );
                #endregion
            }

            #endregion
        }
    }
}
