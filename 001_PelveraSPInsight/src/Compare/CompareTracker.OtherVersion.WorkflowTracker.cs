/*
 * Compares workflows between the primary and secondary SharePoint sites on behalf of the owning
 * CompareTracker. Load reads the webs of both sites and keeps only those whose job IDs belong to
 * the selected radio items. It pairs the webs by ServerRelativeUrl, then pairs workflows by name
 * inside each web pair, and appends the mapped details to the tracker's shared WorkflowComparison
 * list. TrackChanges later reads that list for the tracker's workflowName and passes the retried
 * entries to the tree, so Load has to run first for it to find anything.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SharePoint.Remoting;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Forms;
using Pelvera.SPInsight.Common;

namespace Pelvera.SPInsight.Compare
{
    #region CompareTracker
    /// <summary>
    /// A tracker class which is responsible for tracking the changes in the primary and secondary tree nodes.
    /// </summary>
    public partial class CompareTracker : IDisposable
    {
        #region Trackers
        internal partial class WorkflowTracker : ITracker
        {
            /// <summary>
            /// Owning tracker, whose tree, blob caches and WorkflowComparison list this class reads
            /// and fills.
            /// </summary>
            CompareTracker trackerBase;
            public WorkflowTracker(CompareTracker trackerBase)
            {
                this.trackerBase = trackerBase;
            }
            public void Dispose()
            {

            }
            public async Task Load()
            {
                var webTreeNodeInformations = trackerBase.tree.SecondaryTree.TreeRadioItems.Where(m => m.IsPrimary).ToList();
                // First throws if the primary tree has no item marked IsPrimary, so Load needs a
                // primary selection before it runs.
                int primaryJobID = trackerBase.tree.PrimaryTree.TreeRadioItems.First(m => m.IsPrimary).JobId;

                // The context comes from the secondary site; the primary workflow XML below is read
                // through a primary site context.
                SharePointContext context = ContextProvider.GetContext(trackerBase.tree.SecondaryTree.SiteUrl);
                // The primary workflow XML has to be fetched through this context; the secondary
                // context is used only for mapping the details.
                SharePointContext primaryContext = ContextProvider.GetContext(trackerBase.tree.PrimaryTree.SiteUrl);

                // Pairing key for webs; a web is processed only if its ServerRelativeUrl exists on
                // both sides.
                Func<Web, string> query = item => item.ServerRelativeUrl;
                Func<Web, string> query1 = item => item.ID;

                //Get primary site
                var webs = await SharePointMetaModel.GetAllWebsAsync(trackerBase.tree.PrimaryTree.SiteUrl);
                //just get the webs for the primary site
                var primaryWebs = webs.Where(w => w.JobId == primaryJobID).ToList();
                //Get secondary site
                var secondaryWebs = (await SharePointMetaModel.GetAllWebsAsync(trackerBase.tree.SecondaryTree.SiteUrl))
                      .Where(m => webTreeNodeInformations.Select(w => w.JobId).Contains(m.JobId)).ToList();
                
                // Example: primary webs "/x" and "/x/y" against secondary web "/x/y" gives one
                // pass, for "/x/y" alone.
                foreach (var id in trackerBase.Intersection(primaryWebs.Select(s => query(s)), secondaryWebs.Select(s => query(s))))
                {
                    //Get primary webs by id
                    IEnumerable<Workflow> primaryWorkflows = null;
                    // The web is looked up by the same ServerRelativeUrl key used for pairing.
                    primaryWorkflows = primaryWebs.FirstOrDefault(item => query(item) == id && item.JobId == primaryJobID)?.Workflows;

                 // Workflows are paired by WorkflowName, and each resulting item is matched
                 // against WorkflowName below.
                 var intersections = trackerBase.Intersection(primaryWorkflows, secondaryWebs.FirstOrDefault(item => query(item) == id)?.Workflows, item => item.WorkflowName);
               
                     foreach (var item in intersections)
                    {
                        //Fill the primary value
                        SourceSiteWorkflow primaryValue = null;
                        // The primary web is looked up again with the same URL and job filter,
                        // then the workflow whose name equals the paired item is taken.
                        primaryValue = SchemaComparison.CreateSourceSiteWorkflow(primaryWebs.FirstOrDefault(w => query(w) == id && w.JobId == primaryJobID)?.Workflows.FirstOrDefault(m => m.WorkflowName == item));


                        // The filter is based on the secondary tree's current node and not on the
                        // paired web.
                        long filteredTreeJobID = trackerBase.tree.SecondaryTree.CurrentNode.JobId;
                        //Find the node type using the information provided in filtering
                        if (trackerBase.tree.SecondaryTree.FilterInformation == null)
                        {
                            SharePointMetaModel.GetWeb(trackerBase.tree.SecondaryTree.SiteUrl, out Web filterSite, filteredTreeJobID);
                            // FilterInformation is created only while it is null, so the first
                            // workflow processed sets it and later iterations keep it.
                            trackerBase.tree.SecondaryTree.FilterInformation = new Pelvera.SPInsight.Core.Filter.ListFilterInformation(string.Empty, filterSite.ID, enTreeNodeType.Web);
                        }

                        //Compare the blobs for primary and secondary if the blobs are not in cache
                        if (!string.IsNullOrWhiteSpace(primaryValue.NewGUID))
                        {
                            // The workflow XML is wrapped in a Blob element so it can be looked up
                            // in the cached source and target blob sets.
                            var blob = @"<Blob>" + await SchemaComparison.GetWorkflowXmlAsync(primaryContext, primaryJobID, primaryValue.NewGUID) + @"</Blob>";
                            var inSourceBlobs = await trackerBase.SourceBlobs.TruncatableContains(true,
                                trackerBase.BlobLocation, blob);
                            var inTargetBlobs = await trackerBase.TargetBlobs.TruncatableContains(true,
                                trackerBase.BlobLocation, blob);
                            // The third delegate passes the negation of the target lookup, so it
                            // is true when the blob is absent from the target cache.
                            var details = context.SchemaComparison.MapContentType(() => primaryValue
                                , () => inSourceBlobs
                                 , () => !inTargetBlobs
                                 , () => null
                                 , p => p.ItemType);

                            trackerBase.WorkflowComparison.AddRange(details);
                        }
                        else
                        if (!string.IsNullOrWhiteSpace(primaryValue.ItemType))
                        {
                            // Used when the workflow has no NewGUID but has an ItemType; the
                            // predicate is true when the secondary tree holds more than two radio
                            // items. If both fields are blank, nothing is added.
                            var details = context.SchemaComparison.MapWorkflowNodes(() => primaryValue
                            , () => primaryValue
                             , () => primaryValue
                             , () => null
                               , p => p.ItemType, (p, c) => trackerBase.tree.SecondaryTree.TreeRadioItems.Count > 2);
                            trackerBase.WorkflowComparison.AddRange(details);
                        }
                    }

                    // Runs once for each paired web, after that web's workflows have been
                    // appended.
                    trackerBase.UpdateNodeCompareStatus(ref trackerBase.WorkflowComparison, nameof(Workflow));             
                }
            }
            public async Task TrackChanges()
            {
                // If more than one SPWorkflow entry carries the current workflowName, TrackChanges
                // returns without retrying or adding anything.
                if (trackerBase.WorkflowComparison.Where(m => (enTreeNodeType)m.NodeType == enTreeNodeType.SPWorkflow && m.ID.Equals(trackerBase.workflowName)).Count() > 1)
                    return;
                // Only the SPWorkflow entries whose ID equals workflowName are retried, and the
                // awaited result is added to the tree.
                var workflows = await Common.ReTryFailures(trackerBase.WorkflowComparison.Where(m => (enTreeNodeType)m.NodeType == enTreeNodeType.SPWorkflow && m.ID.Equals(trackerBase.workflowName)));
                trackerBase.tree.AddWorkflows(workflows);
            }
        }
        #endregion
    }
    #endregion
}
