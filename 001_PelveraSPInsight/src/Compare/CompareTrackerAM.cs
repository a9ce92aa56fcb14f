/*
 * Rebuilds the stored comparison of list views between the primary job and the other jobs in the
 * owner's node list. Load empties the SourceListViews and TargetListViews tables and builds a
 * deduplicated set of list keys from the owner's compareDataModelList. For each key it gathers the
 * matching lists from all jobs. The primary job's views become source rows. Views found in other
 * jobs' lists become target rows, which are compared with the primary view through
 * ListViewViewModel.GetDifference, flagged, and linked to the source row. Matching uses IDs or,
 * for DifferentAgent, titles and URLs, narrowed by the first setting's Scope; errors inside the
 * comparison are logged, not rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Entity;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        #region Inner Class
        internal partial class TrackerView : ITracker, IDisposable
        {
            //Product-Instance and Primary List/Library data applies to views
            public async System.Threading.Tasks.Task Load()
            {
                // The context lives for the whole method, so the removals below and every added
                // row go through this one change tracker.
                using (var context = new SharePointContext(_owner.DBConnectionString.GetConnectionString()))
                {
                    // Failures anywhere in the comparison land in the catch below, and the finally
                    // block still saves and registers the Views node.
                    try
                    {
                        //Delete data from existing tables and do fresh comparison
                        //This applies to deleted or created views in source
                        context.SourceListViews.RemoveRange(context.SourceListViews);
                        // Both removals stay pending until the first SaveChangesAsync (or the
                        // final SaveChanges) commits them along with the new rows.
                        context.TargetListViews.RemoveRange(context.TargetListViews);

                        // The first node marked IsPrimary supplies the job whose lists act as the
                        // source. With no primary node, FirstOrDefault gives the default JobId and
                        // primaryLists ends up empty.
                        var primaryJobID = _owner.nodeInfoList.Where(m => m.IsPrimary == true).Select(m => m.JobId).FirstOrDefault();

                        // Filled only from the primary job; every FindIndex below searches this
                        // list.
                        var primaryLists = new List<List>();
                        // Collects one key per distinct list across all jobs, in first-seen order.
                        var lstProperties = new List<ListProperty>();
                        // A null compareDataModelList leaves both collections empty, so the key
                        // loop does nothing and only the cleared tables get saved.
                        if (_owner.compareDataModelList != null)
                        {
                            // Projects each list to a key. DifferentAgent keys carry Title and
                            // ParentWebUrl because IDs are not matched across agents in that mode.
                            // The other mode keys only by Id.
                            var sourceProperties = _owner._agentType == AgentType.DifferentAgent ?
                                                    _owner.compareDataModelList.Select(lst => new ListProperty()
                                                    {
                                                        Title = lst.Title,
                                                        Url = lst.ParentWebUrl
                                                    }).ToList() : _owner.compareDataModelList.Select(lst => new ListProperty()
                                                    {
                                                        Id = lst.ID
                                                    }).ToList();
                            // Linear deduplication: each key is checked against those already
                            // kept, which is quadratic in the number of lists but keeps the first
                            // occurrence.
                            foreach (var instance in sourceProperties)
                            {
                                bool existInPrimary;
                                if (_owner._agentType == AgentType.DifferentAgent)
                                {
                                    // With Scope 3 a key matches on Title alone, so equally named
                                    // lists under different webs collapse into one key; otherwise
                                    // Title and Url must both match.
                                    existInPrimary = (_owner._settings[0].Scope == 3) ? lstProperties.Where(item => item.Title == instance.Title).Count() > 0 :
                                        lstProperties.Where(item => item.Title == instance.Title && item.Url == instance.Url).Count() > 0;
                                }
                                else
                                    existInPrimary = lstProperties.Where(item => item.Id == instance.Id).Count() > 0;
                                // Only keys not already present are kept, e.g. two jobs each
                                // holding "Tasks" under "/hr" yield one key for DifferentAgent.
                                if (!existInPrimary)
                                    lstProperties.Add(instance);
                            }
                            // primaryLists holds only the lists from the primary job. The index
                            // found below points into this list, not into _owner.compareDataModelList.
                            primaryLists.AddRange(_owner.compareDataModelList.Where(lst => lst.JobId == primaryJobID));
                        }
                        // The set removes further duplicates only according to ListProperty's own
                        // equality; the key matching above has already done the real
                        // deduplication.
                        var uniqueLstProperties = new HashSet<ListProperty>(lstProperties);
                        lstProperties = null;
                        // One pass per list key: find the primary list for it, gather the same
                        // list from every job, then write its source and target view rows.
                        foreach (var value in uniqueLstProperties)
                        {
                            //Source Views
                            List<List> updatedLists = new List<List>();
                            // Ends up -1 when the primary job has no list for this key; source
                            // rows and comparisons are then skipped, and only target rows without
                            // a Flag are written.
                            int index = 0;
                            if (_owner._agentType == AgentType.DifferentAgent)
                            {
                                // Uses the same matching rule as the deduplication above, so the
                                // key finds its own primary list.
                                if (_owner._settings[0].Scope == 3)
                                    index = primaryLists.FindIndex(lst => (lst.Title == value.Title));
                                else
                                    index = primaryLists.FindIndex(lst => (lst.Title == value.Title && lst.ParentWebUrl == value.Url));
                            }
                            else
                                index = primaryLists.FindIndex(lst => (lst.ID == value.Id));
                            // updatedLists holds the list for this key from every job, primary
                            // included, in compareDataModelList order.
                            if (_owner._agentType == AgentType.DifferentAgent)
                            {
                                if (_owner._settings[0].Scope == 3)
                                    updatedLists.AddRange(_owner.compareDataModelList.Where(lst => lst.Title == value.Title).ToList());
                                else
                                    updatedLists.AddRange(_owner.compareDataModelList.Where(lst => lst.Title == value.Title && lst.ParentWebUrl == value.Url).ToList());
                            }
                            else
                                updatedLists.AddRange(_owner.compareDataModelList.Where(lst => lst.ID == value.Id).ToList());
                            // The nested list and node loops pair each list with its job's node,
                            // but the view writing below is limited to the first list's pass.
                            foreach (var lst in updatedLists)
                            {
                                foreach (var node in _owner.nodeInfoList)
                                {
                                    #region view insertion
                                    try
                                    {
                                        // Only the node whose JobId owns this list continues;
                                        // every other pairing is skipped.
                                        if (lst.JobId != node.JobId)
                                            continue;

                                        //get product instance's unique ids
                                        var viewIds = new List<string>();
                                        // The null check looks at the current list, yet the ids
                                        // are collected from every list in updatedLists, so the
                                        // union covers views that exist in any job.
                                        if (lst.ListViews != null)
                                        {
                                            foreach (var viewList in updatedLists)
                                            {
                                                try
                                                {
                                                    // DifferentAgent identifies a view by its URL with
                                                    // the first path segment cut off: IndexOf('/', 1)
                                                    // finds the second slash, so
                                                    // "/sites/hr/Lists/T/AllItems.aspx" becomes
                                                    // "/hr/Lists/T/AllItems.aspx". The other mode uses
                                                    // the view ID.
                                                    if (_owner._agentType == AgentType.DifferentAgent)
                                                        viewIds.AddRange(viewList.ListViews.Select(view => view.Url.Substring(view.Url.IndexOf('/', 1))).ToList());
                                                    else
                                                        viewIds.AddRange(viewList.ListViews.Select(view => view.ID).ToList());
                                                }
                                                catch (Exception e)
                                                {
                                                    // A list whose views cannot be read is logged and
                                                    // left out of the id union; the remaining lists
                                                    // still contribute.
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(ListView)", e.InnerException);
                                                }
                                            }
                                        }
                                        // Duplicate view ids from several jobs collapse, so each
                                        // view is written once per key.
                                        var uniqueViewIds = new HashSet<string>(viewIds);
                                        viewIds = null;

                                        // Each distinct view id yields at most one source row and
                                        // one target row per non-primary list that has the view.
                                        foreach (var item in uniqueViewIds)
                                        {
                                            // Restricting the work to the first list in
                                            // updatedLists stops the same views from being written
                                            // again for each further list of this key.
                                            if (lst != updatedLists[0])
                                                continue;

                                            // One source row per view id; target rows created
                                            // further down for the same id reference this object.
                                            var sourceListView = new CompareSourceListView();
                                            // spsViewA is declared outside the instance loop, so
                                            // the primary view found for one list stays available
                                            // when the other jobs' lists are compared.
                                            Pelvera.SPInsight.Core.Models.DataModels.ListView spsViewA = new Pelvera.SPInsight.Core.Models.DataModels.ListView();
                                            foreach (var instanceList in updatedLists)
                                            {
                                                foreach (var instanceNode in _owner.nodeInfoList)
                                                {
                                                    // Pairs each list with its own job's node so that
                                                    // IsPrimary tells which side the list belongs to.
                                                    if (instanceNode.JobId != instanceList.JobId)
                                                        continue;

                                                    // Source rows come only from the primary job and
                                                    // only when a primary list exists for this key.
                                                    if (instanceNode.IsPrimary && !index.Equals(-1))
                                                    {
                                                        //Get the values for source
                                                        int sourceViewUid = 0;
                                                        // FirstOrDefault leaves spsViewA null when the
                                                        // primary list lacks this view; the FindIndex below
                                                        // then returns -1 and no source row is written.
                                                        if (_owner._agentType == AgentType.DifferentAgent)
                                                            spsViewA = primaryLists[index].ListViews.Where(myItem => myItem.Url.Substring(myItem.Url.IndexOf('/', 1)) == item).FirstOrDefault();
                                                        else
                                                            spsViewA = primaryLists[index].ListViews.Where(myItem => myItem.ID == item).FirstOrDefault();

                                                        if (_owner._agentType == AgentType.DifferentAgent)
                                                            sourceViewUid = primaryLists[index].ListViews.FindIndex(delegate(Pelvera.SPInsight.Core.Models.DataModels.ListView myItem) { return (myItem.Url.Substring(myItem.Url.IndexOf('/', 1)) == item); });
                                                        else
                                                            sourceViewUid = primaryLists[index].ListViews.FindIndex(delegate(Pelvera.SPInsight.Core.Models.DataModels.ListView myItem) { return (myItem.ID == item); });

                                                        // The position itself is not used; -1 only means the
                                                        // primary list has no view with this id.
                                                        if (!sourceViewUid.Equals(-1))
                                                        {
                                                            String importedListWebUrl = "";
                                                            // The root web "/" is not prefixed: RootFolder
                                                            // "Docs" and Title "Documents" give
                                                            // "Docs[Documents]". Under "/hr" the same list gives
                                                            // "/hr/Docs [Documents]".
                                                            if (instanceList.ParentWebUrl == "/")
                                                            {
                                                                importedListWebUrl = string.Format("{0}[{1}]", instanceList.RootFolder, instanceList.Title);
                                                            }
                                                            else
                                                            {
                                                                importedListWebUrl = string.Format("{0}/{1} [{2}]", instanceList.ParentWebUrl, instanceList.RootFolder, instanceList.Title);
                                                            }

                                                            sourceListView.jobId = instanceList.JobId;
                                                            sourceListView.ListId = instanceList.ID;
                                                            sourceListView.ListName = instanceList.Title;
                                                            sourceListView.ListUrl = importedListWebUrl;
                                                            sourceListView.ListUniqueId = instanceList.uniqueId;
                                                            sourceListView.ListViewId = spsViewA.ID;
                                                            sourceListView.ListViewUniqueId = spsViewA.uniqueId;
                                                            // Stored in the same trimmed form as the
                                                            // DifferentAgent key, with the first path segment
                                                            // removed.
                                                            sourceListView.ListViewUrl = spsViewA.Url.Substring(spsViewA.Url.IndexOf('/', 1));
                                                            sourceListView.ParentWebUrl = instanceList.ParentWebUrl;
                                                            sourceListView.ImageUrl = instanceList.ImageUrl;
                                                            context.SourceListViews.Add(sourceListView);
                                                            // Saving right away commits the pending removals on
                                                            // the first pass and persists the source row before
                                                            // the target rows that reference it.
                                                            await context.SaveChangesAsync();
                                                        }
                                                    }

                                                    //Common data for both source and instance views
                                                    List<string> differences = null;
                                                    var targetListView = new CompareTargetListView();
                                                    var targetViewA = new Pelvera.SPInsight.Core.Models.DataModels.ListView();
                                                    // Primary lists stop here; the target and comparison
                                                    // steps below run only for the other jobs' lists.
                                                    if (instanceNode.IsPrimary)
                                                        continue;

                                                    //Get the values for clone
                                                    if (_owner._agentType == AgentType.DifferentAgent)
                                                        targetViewA = instanceList.ListViews.Where(myItem => myItem.Url.Substring(myItem.Url.IndexOf('/', 1)) == item).FirstOrDefault();
                                                    else
                                                        targetViewA = instanceList.ListViews.Where(myItem => myItem.ID == item).FirstOrDefault();

                                                    // if source view exists, compare data
                                                    if (!index.Equals(-1) && (spsViewA != null))
                                                    {
                                                        // The comparison runs only when the primary list
                                                        // exists and spsViewA is not null. The primary view
                                                        // is wrapped and diffed against this job's view,
                                                        // whatever that view holds.
                                                        ListViewViewModel refA = new ListViewViewModel(spsViewA);
                                                        ListViewViewModel refB = new ListViewViewModel(targetViewA);
                                                        differences = refA.GetDifference(refB);
                                                    }
                                                    // A job that lacks this view gets no target row,
                                                    // even when the primary job has the view.
                                                    if (targetViewA != null)
                                                    {
                                                        String importedListWebUrl = "";
                                                        if (instanceList.ParentWebUrl == "/")
                                                        {
                                                            importedListWebUrl = string.Format("{0}[{1}]", instanceList.RootFolder, instanceList.Title);
                                                        }
                                                        else
                                                        {
                                                            importedListWebUrl = string.Format("{0}/{1} [{2}]", instanceList.ParentWebUrl, instanceList.RootFolder, instanceList.Title);
                                                        }

                                                        targetListView.jobId = instanceList.JobId;
                                                        targetListView.ListId = instanceList.ID;
                                                        targetListView.ListName = instanceList.Title;
                                                        targetListView.ListUrl = importedListWebUrl;
                                                        targetListView.ListUniqueId = instanceList.uniqueId;
                                                        targetListView.ListViewId = targetViewA.ID;
                                                        targetListView.ListViewUniqueId = targetViewA.uniqueId;
                                                        targetListView.ListViewUrl = targetViewA.Url.Substring(targetViewA.Url.IndexOf('/', 1));
                                                        targetListView.ParentWebUrl = instanceList.ParentWebUrl;
                                                        targetListView.ImageUrl = instanceList.ImageUrl;

                                                        // The link to the source row is set only when a
                                                        // primary view exists and the target view's uniqueId
                                                        // is non-zero.
                                                        if (!index.Equals(-1) && (spsViewA != null) && (targetViewA.uniqueId != 0))
                                                        {
                                                            targetListView.SourceListView = sourceListView;
                                                        }

                                                        //Concat all properties
                                                        string diff = "";
                                                        if (differences != null)
                                                        {
                                                            foreach (string strdiff in differences)
                                                            {
                                                                // Joins the differing properties with commas, e.g.
                                                                // ["Title", "RowLimit"] builds "Title,RowLimit,",
                                                                // and the trailing comma is cut below.
                                                                diff = diff + strdiff + ",";
                                                            }
                                                        }
                                                        // An empty or null difference list leaves Difference
                                                        // unset rather than storing an empty string.
                                                        if (diff != "")
                                                        {
                                                            string concatdiff = diff.Substring(0, diff.Length - 1);
                                                            targetListView.Difference = concatdiff;
                                                        }

                                                        //Set commit status depending on diff
                                                        if (differences != null)
                                                        {
                                                            // Flag has three outcomes: "Different" when
                                                            // properties differ, "Same" for an empty difference
                                                            // list, and unset when no comparison ran because the
                                                            // primary view was missing.
                                                            if (differences.Count > 0)
                                                            {
                                                                targetListView.Flag = "Different";
                                                            }
                                                            else
                                                            {
                                                                targetListView.Flag = "Same";
                                                            }
                                                        }

                                                        context.TargetListViews.Add(targetListView);
                                                        // Each target row is committed as soon as it is
                                                        // added, so rows written before a later failure stay
                                                        // in the table.
                                                        await context.SaveChangesAsync();
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    catch (Exception e)
                                    {
                                        // Errors are caught for each list and node pairing, so one
                                        // failing list does not stop the other keys from being
                                        // processed.
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", e);
                                    }
                                    #endregion
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // Reached for failures outside the per-list handler, such as while
                        // building the keys; rows already saved stay stored.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", e);
                    }
                    finally
                    {
                        // Commits whatever is still pending, including the removals when no row
                        // was ever added.
                        context.SaveChanges();
                        // Runs in the finally block, so the Views node is registered with the
                        // owner even when the comparison failed.
                        _owner.dictionarynodes.Add(SPTreeNodeType.View, "Views");
                    }
                }
            }
        }
        #endregion
    }
}
