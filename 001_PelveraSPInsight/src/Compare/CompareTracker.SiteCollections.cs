/*
 * Builds a site-collection comparison between a primary job and the other jobs, first writing it
 * to the database and then showing it in a tree grid. Load clears the source and target
 * site-collection tables and groups every site collection by a key: server-relative URL for
 * DifferentAgent, Id otherwise. For each key it saves the primary job's entry as a source row, and
 * each other job's entry as a target row with its differences and a Same/Different flag.
 * TrackChanges reads source and target rows back through _spCtx, keeps only targets linked to a
 * source, and adds one tree node per key. That node is tagged with a view model that also goes to
 * the result manager.
 */
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Management;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.UserControls.Advanced;
using System.Windows;
using Pelvera.SPInsight.Core.Compare.ViewModels;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteCollectionCompareTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Outer tracker that supplies the node list, the site collections of all jobs, the
            /// agent type, the connection string and the UI controls.
            /// </summary>
            private CompareTracker trackerBase;

            public SiteCollectionCompareTracker(CompareTracker trackerBase)
            {
                this.trackerBase = trackerBase;
            }

            public void Dispose()
            {
            }

            public async Task Load()
            {
                using (var context = new SharePointContext(this.trackerBase.DBConnectionString.GetConnectionString()))
                {
                    try
                    {
                        // Both tables are emptied so each Load starts from nothing; the removals
                        // are only committed at the next save, which is the first SaveChangesAsync
                        // or the finally block.
                        context.SourceSiteCollection.RemoveRange(context.SourceSiteCollection);
                        context.TargetSiteCollection.RemoveRange(context.TargetSiteCollection);
                        // JobId of the first node marked primary; if no node is primary this is
                        // the default value of the JobId type, and no source rows get written.
                        var primaryJobID = this.trackerBase.nodeInfoList.Where(m => m.IsPrimary)
                                .Select(m => m.JobId)
                                .FirstOrDefault();

                        List<SiteCollection> refSiteCollection = new List<SiteCollection>();
                        List<string> refSites = new List<string>();
                        if (this.trackerBase.SiteCollectionCollection != null)
                        {
                            if (this.trackerBase._agentType == AgentType.DifferentAgent)
                            {
                                refSites.AddRange(this.trackerBase.SiteCollectionCollection.Select(item => item.ServerRelativeURL).ToList());
                            }
                            else
                                refSites.AddRange(this.trackerBase.SiteCollectionCollection.Select(item => item.Id.ToString()).ToList());
                            // Only the primary job's site collections serve as the reference side
                            // of each comparison.
                            refSiteCollection.AddRange(this.trackerBase.SiteCollectionCollection.Where(w => w.JobId == primaryJobID));
                        }

                        // Collapses keys shared across jobs, e.g. three jobs that each have
                        // "/sites/hr" produce one key and so one loop pass.
                        var uniqueSites = new HashSet<string>(refSites);
                        refSites = null;

                        foreach (var site in uniqueSites)
                        {
                            CompareSourceSiteCollection CompareSourceItem = new CompareSourceSiteCollection();
                            List<SiteCollection> compareSiteCollectionList = new List<SiteCollection>();
                            int curIndex = 0;
                            if (this.trackerBase._agentType == AgentType.DifferentAgent)
                            {
                                // Position of the primary job's entry for this key, or -1 when the
                                // primary job lacks it; -1 disables both the source row and the
                                // difference check below.
                                curIndex = refSiteCollection.FindIndex(m => m.ServerRelativeURL == site);
                            }
                            else
                                curIndex = refSiteCollection.FindIndex(m => m.Id.ToString() == site);

                            if (this.trackerBase._agentType == AgentType.DifferentAgent)
                            {
                                compareSiteCollectionList.AddRange(this.trackerBase.SiteCollectionCollection.Where(item => item.ServerRelativeURL == site).ToList());
                            }
                            else
                                compareSiteCollectionList.AddRange(this.trackerBase.SiteCollectionCollection.Where(item => item.Id.ToString() == site).ToList());

                            // OrderBy on a bool puts false first, so the primary job's entry is
                            // handled before the others and its source row exists before any
                            // target row for the same key.
                            foreach (var item in compareSiteCollectionList.OrderBy(w => w.JobId != primaryJobID))
                            {
                                int rowIndex = 0;
                                SiteCollection item1 = new SiteCollection();

                                foreach (var m in this.trackerBase.nodeInfoList)
                                {
                                    if (!curIndex.Equals(-1))
                                    {
                                        item1 = refSiteCollection[curIndex];
                                        // Matches only when the current item is the primary entry
                                        // itself (it is also in refSiteCollection) and the node is
                                        // the primary one, so one source row is written per key.
                                        if (item1 == item && item.JobId == m.JobId && m.IsPrimary)
                                        {
                                            CompareSourceItem.Url = item1.url;
                                            CompareSourceItem.SiteCollectionId = item1.Id.ToString();
                                            CompareSourceItem.ServerRelativeUrl = item1.ServerRelativeURL;
                                            CompareSourceItem.SiteCollectionUniqueId = item1.uniqueId;
                                            CompareSourceItem.jobId = item1.JobId;
                                            context.SourceSiteCollection.Add(CompareSourceItem);
                                            // Saved straight away so the source row is stored
                                            // before target rows that may reference it.
                                            await context.SaveChangesAsync();
                                        }
                                    }
                                    if (item.JobId == m.JobId)
                                    {
                                        ComparisonDetails details = new ComparisonDetails();
                                        details.Type = SPTreeNodeType.CompareSite;
                                        CompareTargetSiteCollection targetSC = new CompareTargetSiteCollection();

                                        // Entries of the primary job produce no target row; every
                                        // other job's entry with the same key produces one.
                                        if (!m.IsPrimary)
                                        {
                                            // Differences are computed only against an existing
                                            // primary counterpart; without one, this step assigns
                                            // no difference list.
                                            if (curIndex != -1)
                                            {
                                                SiteCollectionViewModel sourceViewModel = new SiteCollectionViewModel(item1);
                                                SiteCollectionViewModel targetViewModel = new SiteCollectionViewModel(item);

                                                details.differences = sourceViewModel.GetDifference(targetViewModel);
                                            }

                                            targetSC.Url = item.url;
                                            targetSC.SiteCollectionId = item.Id.ToString();
                                            targetSC.ServerRelativeUrl = item.ServerRelativeURL;
                                            targetSC.SiteCollectionUniqueId = item.uniqueId;
                                            targetSC.jobId = item.JobId;

                                            details.UniqueId = item.uniqueId;
                                            details.JobId = item.JobId;

                                            // The target is linked to the source only when
                                            // CompareSourceItem carries a nonzero uniqueId; when
                                            // the key had no primary entry, CompareSourceItem is
                                            // still the fresh object created for this key.
                                            if (CompareSourceItem.uniqueId != 0)
                                                targetSC.SourceSiteCollection = CompareSourceItem;
                                            string differenceString = "";

                                            if (details.differences != null)
                                            {
                                                foreach (string difference in details.differences)
                                                {
                                                    // Joins the differences with commas, e.g.
                                                    // ["Title","Owner"] becomes "Title,Owner,"; the
                                                    // trailing comma is cut below to give "Title,Owner".
                                                    differenceString = differenceString + difference + ",";
                                                }
                                            }

                                            if (differenceString != "")
                                            {
                                                targetSC.Difference = differenceString.Substring(0, differenceString.Length - 1);
                                            }

                                            // Flag is "Different" for a non-empty list and "Same"
                                            // for an empty one; with a null list both Flag and
                                            // Difference are left unset.
                                            if (details.differences != null)
                                            {
                                                if (details.differences.Count > 0)
                                                    targetSC.Flag = "Different";
                                                else
                                                    targetSC.Flag = "Same";
                                            }

                                            context.TargetSiteCollection.Add(targetSC);
                                            await context.SaveChangesAsync();
                                        }
                                    }
                                    rowIndex++;
                                }
                            }

                        }
                    }
                    catch (Exception ex)
                    {
                        // Exceptions are logged and not rethrown, so callers see Load complete
                        // normally even after a failure.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                    }
                    finally
                    {
                        // Runs even after an error, committing whatever removals and additions are
                        // still pending; with no site keys this is where the clear takes effect.
                        context.SaveChanges();
                        // Registers the label shown for the site-collection comparison node type.
                        this.trackerBase.dictionarynodes.Add(SPTreeNodeType.CompareSiteCollection, "Site collection settings");
                    }
                }
            }
            public async Task TrackChanges()
            {
                // Grid controls must be touched on their owning thread, so a call from another
                // thread is rerun there.
                if (this.trackerBase._treeGridView.InvokeRequired)
                {
                    // Invoke returns the Task of the rerun; awaiting it waits until that run ends,
                    // and the return keeps this thread from running the body too.
                    await (Task)this.trackerBase._treeGridView.Invoke(new Func<Task>(this.TrackChanges));
                    return;
                }

                CompareSiteCollectionComparer comparer = new CompareSiteCollectionComparer();


                List<CompareTargetSiteCollection> CompareTargetSiteList = new List<CompareTargetSiteCollection>();
                List<CompareTargetSiteCollection> CompareSourceSiteList = new List<CompareTargetSiteCollection>();

                var compareSourceList = from target in this.trackerBase._spCtx.SourceSiteCollection
                                        select target;

                var compareTargetlist = from source in this.trackerBase._spCtx.TargetSiteCollection
                                        select source;

                // SelectMany yields only target rows attached to some source row through
                // TargetedSiteCollection.
                CompareSourceSiteList = compareSourceList.SelectMany(m => m.TargetedSiteCollection).ToList();
                CompareTargetSiteList = compareTargetlist.ToList();

                // Intersect returns the distinct elements of the first list that also occur in the
                // second, using the type's default equality, so this keeps target rows that are
                // linked to a source.
                IEnumerable<CompareTargetSiteCollection> duplicates = CompareTargetSiteList.Intersect(CompareSourceSiteList);
                // Same overlap as above but drawn from the linked list; it is used below only to
                // look up a target job id for each key.
                IEnumerable<CompareTargetSiteCollection> same = CompareSourceSiteList.Intersect(CompareTargetSiteList);
                List<CompareSiteCollectionViewModel> compareSourceNode = new List<CompareSiteCollectionViewModel>();
                List<string> refSites = new List<string>();
                // Sites are grouped by server-relative URL for DifferentAgent reports and by
                // SiteCollectionId for the others, the same key as the filter inside the loop.
                refSites.AddRange(this.trackerBase.SiteCollectionCollection.Select(item => this.trackerBase._agentType == AgentType.DifferentAgent ? item.ServerRelativeURL : item.Id.ToString()).ToList());
                // Keys are deduplicated exactly as in Load, so each key gets one tree node.
                var uniqueSites = new HashSet<string>(refSites);

                foreach (var site in uniqueSites)
                {
                    TreeGridNode SiteCollectionNode = null;
                    // Dispatcher.Invoke blocks until the node is added on the UI thread, so
                    // SiteCollectionNode is set before the next line uses it.
                    Application.Current.Dispatcher.Invoke(new Action(delegate()
                    {
                        SiteCollectionNode = this.trackerBase._treeGridView.Nodes.Add("");
                    }));
                    SiteCollectionNode.ShowCheckBox = false;
                    // JobId and SiteCollectionUniqueId come from the linked source row when there
                    // is one, and from the target row otherwise; TargetSite is the first matching
                    // linked job id, or the default when none match.
                    if (this.trackerBase._agentType == AgentType.DifferentAgent)
                        compareSourceNode = duplicates.Where(m => m.ServerRelativeUrl == site).Select(m => new CompareSiteCollectionViewModel()
                        {
                            Title = m.Url,
                            Url = m.Url,
                            ServerRelativeUrl = m.ServerRelativeUrl,
                            SiteCollectionId = m.SiteCollectionId,
                            JobId = m.SourceSiteCollection == null ? m.jobId : m.SourceSiteCollection.jobId,
                            Flag = m.Flag,
                            Difference = m.Difference,
                            SiteCollectionUniqueId = m.SourceSiteCollection == null ? m.uniqueId : m.SourceSiteCollection.uniqueId,
                            TargetSite = same.Where(k => k.ServerRelativeUrl == site).Select(k => k.jobId).FirstOrDefault()
                        }).Distinct().ToList();
                    else
                        compareSourceNode = duplicates.Where(m => m.SiteCollectionId == site).Select(m => new CompareSiteCollectionViewModel()
                        {
                            Title = m.Url,
                            Url = m.Url,
                            ServerRelativeUrl = m.ServerRelativeUrl,
                            SiteCollectionId = m.SiteCollectionId,
                            JobId = m.SourceSiteCollection == null ? m.jobId : m.SourceSiteCollection.jobId,
                            Flag = m.Flag,
                            Difference = m.Difference,
                            SiteCollectionUniqueId = m.SourceSiteCollection == null ? m.uniqueId : m.SourceSiteCollection.uniqueId,
                            TargetSite = same.Where(k => k.SiteCollectionId == site).Select(k => k.jobId).FirstOrDefault()
                        }).Distinct().ToList();

                    // Only the first view model for a key is kept; a key with no linked target
                    // still gets its empty node, but with no Tag and no entry in the result
                    // manager.
                    if (compareSourceNode.Count > 0)
                    {
                        this.trackerBase.compResultMgr.SiteCollectionNodeList.Add(compareSourceNode[0]);

                        SiteCollectionNode.Tag = compareSourceNode[0];
                    }
                }
            }
        }
    }
}
