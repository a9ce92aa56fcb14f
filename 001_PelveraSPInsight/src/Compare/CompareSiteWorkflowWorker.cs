/*
 * Builds the site-workflow comparison tree in the compare grid. It reads source and target site
 * workflows through SharePointContext and turns those allowed by the selected track-change filters
 * into view models. It then renders one parent row per site, with child rows per workflow name.
 * The method first re-enters itself on the grid's thread when called from another thread, and it
 * clears the grid before anything is read. All state comes from the enclosing CompareTracker: the
 * connection string, the filter set, the agent type that decides whether sites are keyed by
 * server-relative URL or by site ID, the gathered webs, the job list that fixes column order, and
 * the image list.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.Entity;
using System.Drawing;
using System.Linq;
using System.Windows;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.UserControls.Advanced;

#endregion

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class CompareSiteWorkflowWorker : ITracker, IDisposable
        {
            #region Methods

            /// <summary>
            /// Fills dockWorkflowResult with one parent row per distinct site and, under the first
            /// matching web of each site, one child row per distinct workflow name. Columns follow
            /// the order of compareTracker.nodeInfoList, so column k holds whatever belongs to the
            /// k-th selected job. The objCompareTracker and progress parameters are not read; all
            /// state comes from the compareTracker field.
            /// </summary>
            public async void CompareSiteWorkflow(CompareTracker objCompareTracker, ProgressChangedEventHandler progress)
            {
                // When called off the grid's thread, the whole method is queued onto that thread
                // with the same arguments and this call returns at once. BeginInvoke does not
                // wait, so the caller gets control back before any rows exist.
                if (compareTracker._treeGridView.InvokeRequired)
                {
                    compareTracker._treeGridView.BeginInvoke(new Action(() => CompareSiteWorkflow(objCompareTracker, progress)));
                    return;
                }
                // Clearing happens before the database is read, so any earlier comparison is
                // dropped even if a later query fails.
                compareTracker._treeGridView.Nodes.Clear();

                // The comparer only keeps a source workflow from being added twice when several
                // target workflows point to it. Target entries are added without this check.
                var comparer = new CompareSiteWorkflowComparer();
                // The context is disposed when this block ends, so every query below must be
                // enumerated inside it, including the deferred srcDistinctTrackDetails and
                // tgtDistinctTrackDetails.
                using (var context = new SharePointContext(compareTracker.DBConnectionString.GetConnectionString()))
                {
                    // Source workflows that no target workflow refers to, so they exist only on
                    // the source side. The query runs when the NotApplicable loop enumerates it.
                    var srcDistinctTrackDetails = context.SourceSiteWorkflows.Where(source => source.TargetedSiteWorkflows.Count == 0).Distinct();
                    // Target workflows whose linked source uniqueId is not found among the source
                    // workflows, so they are new on the target side. The query runs only if
                    // ShowNewItems is selected.
                    var tgtDistinctTrackDetails = context.TargetSiteWorkflows.Where(targetSiteWorkflow => (!context.SourceSiteWorkflows.Select(sourceSiteWorkflow => sourceSiteWorkflow.uniqueId).Contains(targetSiteWorkflow.SourceSiteWorkflow.uniqueId))).Distinct();

                    // Only target rows flagged "Different" or "Same" that have a linked source are
                    // taken. Rows with any other flag value appear in neither list.
                    var DifferentTargetSiteWorkflows = context.TargetSiteWorkflows.Where(m => m.Flag == "Different" && m.SourceSiteWorkflow != null).AsEnumerable().Select(m => m);
                    var SameTargetSiteWorkflows = context.TargetSiteWorkflows.Where(m => m.Flag == "Same" && m.SourceSiteWorkflow != null).AsEnumerable().Select(m => m);

                    // Both lists are materialised here, and the later loops walk these in-memory
                    // lists. Their SourceSiteWorkflow navigation property is read inside those
                    // loops while the context is still open.
                    var targetSiteWorkflowsWithoutDifference = SameTargetSiteWorkflows.ToList();

                    var targetSiteWorkflowsWithDifference = DifferentTargetSiteWorkflows.ToList();

                    // agentDetails collects one view model per source or target workflow from the
                    // enabled filters, in filter order. The site keys, the workflow names and the
                    // child cells below are all derived from it.
                    var agentDetails = new List<CompareSiteWorkflowViewModel>();

                    // Each filter flag adds its own group independently, so selecting several
                    // flags unions their rows.
                    if (compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.NotApplicable))
                    {
                        foreach (var srcTrackDetail in srcDistinctTrackDetails)
                        {
                            var agentDetail = new CompareSiteWorkflowViewModel();
                            agentDetail.Url = srcTrackDetail.Url;
                            agentDetail.ServerRelativeUrl = srcTrackDetail.ServerRelativeUrl;
                            agentDetail.SiteUniqueId = srcTrackDetail.SiteUniqueId;
                            agentDetail.SiteId = srcTrackDetail.SiteId;
                            agentDetail.SiteWorkflowName = srcTrackDetail.SiteWorkflowName;
                            agentDetail.SiteWorkflowUniqueId = srcTrackDetail.SiteWorkflowUniqueId;
                            agentDetail.JobId = srcTrackDetail.jobId;
                            agentDetails.Add(agentDetail);
                        }
                    }

                    if (compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.ShowDifferences))
                    {
                        foreach (var lst in targetSiteWorkflowsWithDifference)
                        {
                            if (lst != null)
                            {
                                // A target row contributes its source counterpart first, so both
                                // sides of the pair land in agentDetails and later fill their own
                                // job columns.
                                if (lst.SourceSiteWorkflow != null)
                                {
                                    var sourceTrackDetail = new CompareSiteWorkflowViewModel();
                                    sourceTrackDetail.Url = lst.SourceSiteWorkflow.Url;
                                    sourceTrackDetail.ServerRelativeUrl = lst.SourceSiteWorkflow.ServerRelativeUrl;
                                    sourceTrackDetail.SiteUniqueId = lst.SourceSiteWorkflow.SiteUniqueId;
                                    sourceTrackDetail.SiteId = lst.SourceSiteWorkflow.SiteId;
                                    sourceTrackDetail.SiteWorkflowName = lst.SourceSiteWorkflow.SiteWorkflowName;
                                    sourceTrackDetail.SiteWorkflowUniqueId = lst.SourceSiteWorkflow.SiteWorkflowUniqueId;
                                    sourceTrackDetail.JobId = lst.SourceSiteWorkflow.jobId;
                                    // Contains with the comparer scans the whole list. For
                                    // example, two target rows pointing at source X add X once
                                    // plus both targets, three entries in all.
                                    if (!agentDetails.Contains(sourceTrackDetail, comparer))
                                    {
                                        agentDetails.Add(sourceTrackDetail);
                                    }
                                }

                                // The target entry keeps Flag and Difference, which later drive
                                // the red row colour and the differences list in the row's Tag.
                                var tTrackDetail = new CompareSiteWorkflowViewModel();
                                tTrackDetail.Url = lst.Url;
                                tTrackDetail.ServerRelativeUrl = lst.ServerRelativeUrl;
                                tTrackDetail.SiteUniqueId = lst.SiteUniqueId;
                                tTrackDetail.SiteId = lst.SiteId;
                                tTrackDetail.SiteWorkflowName = lst.SiteWorkflowName;
                                tTrackDetail.SiteWorkflowUniqueId = lst.SiteWorkflowUniqueId;
                                tTrackDetail.JobId = lst.jobId;
                                tTrackDetail.Flag = lst.Flag;
                                tTrackDetail.Difference = lst.Difference;
                                agentDetails.Add(tTrackDetail);
                            }
                        }
                    }

                    // Mirrors the ShowDifferences block, but walks target rows flagged "Same".
                    if (compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.ShowUnprocessedDifferences))
                    {
                        foreach (var lst in targetSiteWorkflowsWithoutDifference)
                        {
                            if (lst != null)
                            {
                                if (lst.SourceSiteWorkflow != null)
                                {
                                    var sourceTrackDetail = new CompareSiteWorkflowViewModel();
                                    sourceTrackDetail.Url = lst.SourceSiteWorkflow.Url;
                                    sourceTrackDetail.ServerRelativeUrl = lst.SourceSiteWorkflow.ServerRelativeUrl;
                                    sourceTrackDetail.SiteUniqueId = lst.SourceSiteWorkflow.SiteUniqueId;
                                    sourceTrackDetail.SiteId = lst.SourceSiteWorkflow.SiteId;
                                    sourceTrackDetail.SiteWorkflowName = lst.SourceSiteWorkflow.SiteWorkflowName;
                                    sourceTrackDetail.SiteWorkflowUniqueId = lst.SourceSiteWorkflow.SiteWorkflowUniqueId;
                                    sourceTrackDetail.JobId = lst.SourceSiteWorkflow.jobId;
                                    if (!agentDetails.Contains(sourceTrackDetail, comparer))
                                    {
                                        agentDetails.Add(sourceTrackDetail);
                                    }
                                }

                                var tTrackDetail = new CompareSiteWorkflowViewModel();
                                tTrackDetail.Url = lst.Url;
                                tTrackDetail.ServerRelativeUrl = lst.ServerRelativeUrl;
                                tTrackDetail.SiteUniqueId = lst.SiteUniqueId;
                                tTrackDetail.SiteId = lst.SiteId;
                                tTrackDetail.SiteWorkflowName = lst.SiteWorkflowName;
                                tTrackDetail.SiteWorkflowUniqueId = lst.SiteWorkflowUniqueId;
                                tTrackDetail.JobId = lst.jobId;
                                tTrackDetail.Flag = lst.Flag;
                                tTrackDetail.Difference = lst.Difference;
                                agentDetails.Add(tTrackDetail);
                            }
                        }
                    }

                    // Target-only workflows keep Flag and Difference as stored on the row.
                    if (compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.ShowNewItems))
                    {
                        foreach (var details in tgtDistinctTrackDetails)
                        {
                            var agentDetail = new CompareSiteWorkflowViewModel();
                            agentDetail.Url = details.Url;
                            agentDetail.ServerRelativeUrl = details.ServerRelativeUrl;
                            agentDetail.SiteUniqueId = details.SiteUniqueId;
                            agentDetail.SiteId = details.SiteId;
                            agentDetail.SiteWorkflowName = details.SiteWorkflowName;
                            agentDetail.SiteWorkflowUniqueId = details.SiteWorkflowUniqueId;
                            agentDetail.JobId = details.jobId;
                            agentDetail.Flag = details.Flag;
                            agentDetail.Difference = details.Difference;
                            agentDetails.Add(agentDetail);
                        }
                    }

                    // Filter duplicate ones
                    var matchingSitesCollection = new List<string>();
                    // Each entry contributes its site key: the server-relative URL when agents
                    // differ, otherwise the site ID. The HashSet below removes repeats, so a site
                    // seen in several jobs yields one parent row.
                    foreach (var col in agentDetails)
                    {
                        if (compareTracker._agentType == AgentType.DifferentAgent)
                        {
                            matchingSitesCollection.Add(col.ServerRelativeUrl);
                        }
                        else
                        {
                            matchingSitesCollection.Add(col.SiteId);
                        }
                    }

                    var hashset = new HashSet<string>(matchingSitesCollection);

                    // HashSet enumeration order is not a documented order, so parent rows are not
                    // promised to follow the order of agentDetails.
                    foreach (var site in hashset)
                    {
                        var matchingWebs = new List<Web>();
                        // Webs are matched by the same key kind used to build the site key, so the
                        // two branches must stay in step with the ones above.
                        if (compareTracker._agentType == AgentType.DifferentAgent)
                        {
                            matchingWebs = compareTracker.compareDataModelWebs
                                .Where(m => m.ServerRelativeUrl.Equals(site))
                                .AsEnumerable().Select(m => m).ToList();
                        }
                        else
                        {
                            matchingWebs = compareTracker.compareDataModelWebs
                                .Where(m => m.ID.Equals(site)).AsEnumerable().Select(m => m)
                                .ToList();
                        }

                        // A parent row is added for every site key, even one with no matching web,
                        // in which case its cells stay empty.
                        TreeGridNode siteNode = null;
                        // The dispatcher branch adds the node and awaits the dispatcher operation,
                        // so siteNode is set before it is used below.
                        if (compareTracker._treeGridView.InvokeRequired)
                        {
                            await Application.Current.Dispatcher.BeginInvoke((Action) delegate
                            {
                                siteNode = compareTracker._treeGridView.Nodes.Add("");
                            });
                        }
                        else
                        {
                            siteNode = compareTracker._treeGridView.Nodes.Add("");
                        }

                        // Each web fills the parent row's cell in the column of its job, so webs
                        // from different jobs fill different cells of the same parent row.
                        foreach (var web in matchingWebs)
                        {
                            var webDetail = web;
                            // j is the column index. It follows the position in nodeInfoList and
                            // restarts at 0 for each web.
                            var j = 0;
                            foreach (var subweb in compareTracker.nodeInfoList)
                            {
                                // Only the column whose job matches this web is filled; the other
                                // columns keep whatever they already hold.
                                if (webDetail.JobId == subweb.JobId)
                                {
                                    var subweburl = webDetail.Url;
                                    siteNode.Image = compareTracker._imageList.Images["site"];
                                    var c = siteNode.Cells[j];
                                    c.Value = subweburl;
                                    // Child rows are built only when the web has WebFeatures; a
                                    // web without them still fills its cell in the parent row.
                                    if (webDetail.WebFeatures != null)
                                    {
                                        // The names come from every gathered workflow, not only
                                        // those of this site. A name yields a child row under the
                                        // current site only when this site has a workflow of that name.
                                        var workflowNames = new List<string>();
                                        foreach (var agentDetail in agentDetails)
                                        {
                                            workflowNames.Add(agentDetail.SiteWorkflowName);
                                        }

                                        // Duplicate names collapse, so one name yields at most one
                                        // child row per site.
                                        var hashsetforworkflow = new HashSet<string>(workflowNames);

                                        foreach (var workflowName in hashsetforworkflow)
                                        {
                                            var siteWorkflow = workflowName;
                                            var comparisonDetailsList = new List<ComparisonDetails>();
                                            // Children are built only while processing the first
                                            // matching web, so a site matched by webs from several
                                            // jobs gets its workflow rows once rather than once
                                            // per web. The test compares Web object references.
                                            if (webDetail != matchingWebs[0])
                                            {
                                                continue;
                                            }

                                            // i is the child row's column index. It advances once
                                            // per job in nodeInfoList, whether or not that job had
                                            // a match.
                                            var i = 0;
                                            var matchingOtherSiteWorkflows = new List<CompareSiteWorkflowViewModel>();
                                            // Matching is by exact name within this site and
                                            // compares across all jobs. One child row therefore
                                            // gathers the same-named workflow of this site from
                                            // each job, one entry per column.
                                            matchingOtherSiteWorkflows = agentDetails.Where(m => m.SiteWorkflowName.Equals(siteWorkflow) && (compareTracker._agentType == AgentType.DifferentAgent ? m.ServerRelativeUrl == site : m.SiteId == site)).ToList();
                                            // An empty match list adds no child row for this name.
                                            if (matchingOtherSiteWorkflows.Count > 0)
                                            {
                                                TreeGridNode siteWorkflowrow = null;
                                                if (compareTracker._treeGridView.InvokeRequired)
                                                {
                                                    await Application.Current.Dispatcher.BeginInvoke((Action) delegate
                                                    {
                                                        siteWorkflowrow = siteNode.Nodes.Add("");
                                                    });
                                                }
                                                else
                                                {
                                                    siteWorkflowrow = siteNode.Nodes.Add("");
                                                }

                                                // Example: jobs [A, B], workflow Approve from A
                                                // (source) and from B (target, Flag Different,
                                                // Difference "Name,Desc"). Cells 0 and 1 both read
                                                // Approve, the row turns red, and Tag holds two
                                                // entries; B's entry has differences [Name, Desc].
                                                foreach (var sub in compareTracker.nodeInfoList)
                                                {
                                                    foreach (var otherSiteworkflow in matchingOtherSiteWorkflows)
                                                    {
                                                        if (otherSiteworkflow.JobId == sub.JobId)
                                                        {
                                                            var comparisonDetails = new ComparisonDetails();
                                                            comparisonDetails.Type = SPTreeNodeType.SiteWorkflow;
                                                            comparisonDetails.UniqueId = otherSiteworkflow.SiteWorkflowUniqueId;
                                                            comparisonDetails.JobId = otherSiteworkflow.JobId;
                                                            if (otherSiteworkflow.Difference != null)
                                                            {
                                                                // Difference is split on commas without trimming, so
                                                                // "Name, Desc" gives "Name" and " Desc".
                                                                comparisonDetails.differences = otherSiteworkflow.Difference.Split(',').ToList<string>();
                                                            }

                                                            // An entry is added for every match of this job, so
                                                            // if two matching workflows share a job, both appear
                                                            // in the Tag while the cell shows the later one's
                                                            // name.
                                                            comparisonDetailsList.Add(comparisonDetails);

                                                            var subweburlworkflowname = otherSiteworkflow.SiteWorkflowName;
                                                            var sitecell1 = siteWorkflowrow.Cells[i] as TreeGridCell;
                                                            sitecell1.Value = subweburlworkflowname;
                                                            sitecell1.ImageVisible = true;
                                                            siteWorkflowrow.Image = compareTracker._imageList.Images["workflow.png"];
                                                            // Once any entry in the row is Different, the whole
                                                            // row stays red; nothing here resets the colour.
                                                            if (otherSiteworkflow.Flag == "Different")
                                                            {
                                                                siteWorkflowrow.DefaultCellStyle.ForeColor = Color.Red;
                                                            }
                                                        }
                                                    }

                                                    // The image shows only in cells that received a
                                                    // name; a job column with no match gets its image
                                                    // hidden.
                                                    var sitecell = siteWorkflowrow.Cells[i] as TreeGridCell;
                                                    if (sitecell.Value != null && sitecell.Value != "")
                                                    {
                                                        sitecell.ImageVisible = true;
                                                    }
                                                    else
                                                    {
                                                        sitecell.ImageVisible = false;
                                                    }

                                                    i++;
                                                }

                                                // Sorting by JobId makes the Tag order independent
                                                // of nodeInfoList order and of the order in which
                                                // matches were found.
                                                comparisonDetailsList = comparisonDetailsList.OrderBy(m => m.JobId).ToList();
                                                siteWorkflowrow.Tag = comparisonDetailsList;
                                            }
                                        }
                                    }
                                }

                                // This runs for every job column on every web, so after each web
                                // the parent row's images match which cells hold a URL.
                                var cell = siteNode.Cells[j] as TreeGridCell;
                                if (cell.Value != null && cell.Value != "")
                                {
                                    cell.ImageVisible = true;
                                }
                                else
                                {
                                    cell.ImageVisible = false;
                                }

                                j++;
                            }
                        }
                    }
                }
            }

            #endregion
        }
    }
}
