/*
 * Rebuilds the stored workflow comparison. It clears the source and target workflow tables and
 * groups the compared webs by a shared key. It then writes one source row per workflow name found
 * on the primary job's web, and one target row per matching workflow on each non-primary job's
 * web. Target rows carry the differing properties from WorkflowViewModel.GetDifference and a Same
 * or Different flag. The key is the server-relative URL when the agent type is DifferentAgent and
 * the web ID otherwise. Rows are saved one at a time, and a final save plus registration of the
 * Workflow node type runs at the end even when the comparison loop throws.
 */
using Pelvera.SPInsight.Core.Compare.DataModels;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.SPInsight.Core;
using Pelvera.Windows.Application.Logging;
using System.Threading.Tasks;
using System.Xml;
using System.Windows.Forms;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Properties;
using Pelvera.SPInsight.UserControls;


namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class WorkflowTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Reads trackerBase.compareDataModelWebs and trackerBase.nodeInfoList, so both must be
            /// filled before this runs. A null web list leaves every loop empty, so only the
            /// clearing save and the node registration take place.
            /// </summary>
            private async Task TrackWorkflowsAsync()
            {
                // The context is disposed when the method finishes, after the save in the finally
                // block.
                using (SharePointContext context = new SharePointContext(trackerBase.DBConnectionString.GetConnectionString()))
                {
                    try
                    {
                        try
                        {
                            // Marks every existing row of both tables for deletion. Nothing is
                            // removed until the first SaveChangesAsync or the final SaveChanges
                            // commits it, so the tables end up holding only this run's results.
                            context.SourceSiteWorkflows.RemoveRange(context.SourceSiteWorkflows);
                            context.TargetSiteWorkflows.RemoveRange(context.TargetSiteWorkflows);
                            int primaryJobID = trackerBase.nodeInfoList.Where(m => m.IsPrimary == true).Select(m => m.JobId).FirstOrDefault();
                            List<Web> webs = new List<Web>();
                            List<string> ParticularWebUrls = new List<string>();
                            if (trackerBase.compareDataModelWebs != null)
                            {
                                // The key kind chosen here must match the lookups inside the loop,
                                // which branch on the same agent type.
                                if (trackerBase._agentType == AgentType.DifferentAgent)
                                    ParticularWebUrls.AddRange(trackerBase.compareDataModelWebs.Select(item => item.ServerRelativeUrl).ToList());
                                else
                                    ParticularWebUrls.AddRange(trackerBase.compareDataModelWebs.Select(item => item.ID).ToList());
                                // Keeps only webs with at least one of ID or ServerRelativeUrl
                                // non-empty. A web with both empty is dropped here and from the
                                // per-key lists below.
                                webs.AddRange(trackerBase.compareDataModelWebs.Where((m) => m.ID != String.Empty || m.ServerRelativeUrl != string.Empty ));
                            }
                            // The HashSet removes duplicate keys, so each site is processed once.
                            // For example, three webs sharing the URL "/sites/a" from three jobs
                            // yield a single key.
                            HashSet<string> XSite = new HashSet<string>(ParticularWebUrls);
                            ParticularWebUrls = null;
                            // Each key is handled on its own; index and the per-key web list are
                            // recomputed on every iteration.
                            foreach (string id in XSite)
                            {
                                int index = 0;
                                
                                List<Web> currentSiteWebs = new List<Web>();

                                // index points at the first web in webs with this key, and that
                                // web supplies the source workflows. A value of -1 means nothing
                                // matched, which turns off both source rows and the difference
                                // calculation.
                                if (trackerBase._agentType == AgentType.DifferentAgent)
                                    index = webs.FindIndex(m => m.ServerRelativeUrl == id);
                                else
                                    index = webs.FindIndex(m => m.ID == id);

                                // Holds every web with this key, in list order. Its first entry
                                // decides the single pass that writes rows.
                                if (trackerBase._agentType == AgentType.DifferentAgent)
                                    currentSiteWebs.AddRange(trackerBase.compareDataModelWebs.Where((m) => m.ServerRelativeUrl == id && (m.ID != String.Empty || m.ServerRelativeUrl != string.Empty )).ToList());
                                else
                                    currentSiteWebs.AddRange(trackerBase.compareDataModelWebs.Where((m) => m.ID == id && (m.ID !=String.Empty || m.ServerRelativeUrl!=string.Empty )).ToList());

                                foreach (Web currentWeb in currentSiteWebs)
                                {
                                    int nodeCount = 0;

                                    foreach (var node in trackerBase.nodeInfoList)
                                    {
                                        // Only nodes whose JobId matches this web take part; all
                                        // other nodes are skipped.
                                        if (currentWeb.JobId.Equals(node.JobId))
                                        {
                                            List<string> XWorkflows = new List<string>();
                                            // Names are gathered from all webs under the key, not
                                            // only currentWeb, so a workflow present only on a
                                            // target web still gets a target row. If currentWeb
                                            // itself has no workflows, the set stays empty.
                                            if (currentWeb.Workflows != null)
                                            {
                                                foreach (Web siteWeb in currentSiteWebs.Where(w => w.Workflows != null))
                                                    XWorkflows.AddRange(siteWeb.Workflows.Select(item => item.WorkflowName).ToList());
                                            }
                                            // Duplicate names collapse, so a name present on both
                                            // source and target is compared once.
                                            HashSet<string> siteWorkflows = new HashSet<string>(XWorkflows);

                                            XWorkflows = null;

                                            foreach (string siteWorkflow in siteWorkflows)
                                            {
                                                // Only the first web under the key writes rows.
                                                // Without this check every web would repeat the same
                                                // comparisons and insert duplicate rows.
                                                if (currentWeb == currentSiteWebs[0])
                                                {
                                                    CompareSourceSiteWorkflow compareSourceSiteWorkflow = new CompareSourceSiteWorkflow();
                                                    // workflow starts as a blank instance, not null, and
                                                    // is replaced only when the primary branch runs. A
                                                    // non-primary node visited before the primary one is
                                                    // therefore compared against this blank object.
                                                    Workflow workflow = new Workflow();

                                                    // Visits every web under the key, including the
                                                    // first, so both the primary web and each target web
                                                    // are checked against the nodes with their job.
                                                    foreach (Web otherWeb in currentSiteWebs)
                                                    {
                                                        int otherNodeCount = 0;

                                                        foreach (var siteNode in trackerBase.nodeInfoList)
                                                        {
                                                            if (!otherWeb.JobId.Equals(siteNode.JobId))
                                                                continue;

                                                            // A source row is written only for a node marked
                                                            // primary, and only if the key matched a web in
                                                            // webs.
                                                            if (siteNode.IsPrimary == true && !index.Equals(-1))
                                                            {
                                                                int wfindex = 0;
                                                                // Looks up the name in webs[index], not in otherWeb.
                                                                // A missing name leaves workflow null, and the
                                                                // FindIndex check below then skips the source row.
                                                                workflow = webs[index].Workflows.Where(m => m.WorkflowName == siteWorkflow).FirstOrDefault(); ;
                                                                wfindex = webs[index].Workflows.FindIndex(m => m.WorkflowName == siteWorkflow);

                                                                if (!wfindex.Equals(-1))
                                                                {
                                                                    // Copies the site identity from the workflow's own
                                                                    // web reference and the workflow's identity into the
                                                                    // source record.
                                                                    compareSourceSiteWorkflow.Url = workflow.web.Url;
                                                                    compareSourceSiteWorkflow.SiteId = workflow.web.ID;
                                                                    compareSourceSiteWorkflow.ServerRelativeUrl = workflow.web.ServerRelativeUrl;
                                                                    compareSourceSiteWorkflow.SiteUniqueId = workflow.web.uniqueId;
                                                                    compareSourceSiteWorkflow.jobId = workflow.web.JobId;
                                                                    compareSourceSiteWorkflow.SiteWorkflowUniqueId = workflow.uniqueId;
                                                                    compareSourceSiteWorkflow.SiteWorkflowName = workflow.WorkflowName;

                                                                    context.SourceSiteWorkflows.Add(compareSourceSiteWorkflow);
                                                                    // Saves at once; the first call also commits the
                                                                    // pending deletions.
                                                                    await context.SaveChangesAsync();
                                                                }
                                                            }

                                                            // A new details object is made per node. Its
                                                            // differences stay null unless the comparison below
                                                            // runs, which later leaves Flag unset.
                                                            ComparisonDetails details = new ComparisonDetails();
                                                            details.Type = Core.SPTreeNodeType.Workflow;
                                                            

                                                            CompareTargetSiteWorkflow compareTargetSiteWorkflow = new CompareTargetSiteWorkflow();
                                                            Workflow otherWorkflow = new Workflow();

                                                            // Target rows come only from non-primary nodes. The
                                                            // null-conditional calls treat a web with no
                                                            // workflows as not found, giving a null
                                                            // otherWorkflow and an index of -1.
                                                            if (!siteNode.IsPrimary)
                                                            {
                                                                otherWorkflow = otherWeb.Workflows?.Where(m => m.WorkflowName == siteWorkflow).FirstOrDefault();
                                                                int otherwfindex = otherWeb.Workflows?.FindIndex(m => m.WorkflowName == siteWorkflow) ?? -1;

                                                                // Differences are computed only when the key matched
                                                                // a source web and workflow is not null.
                                                                // otherWorkflow may be null here and is passed to
                                                                // the view model as it is.
                                                                if (!index.Equals(-1) && workflow != null)
                                                                {
                                                                    WorkflowViewModel comparesiteworkflowviewmodel=new WorkflowViewModel(workflow);
                                                                    WorkflowViewModel othercomparesiteworkflowviewmodel=new WorkflowViewModel(otherWorkflow);
                                                                    details.differences = comparesiteworkflowviewmodel.GetDifference(othercomparesiteworkflowviewmodel);
                                                                }

                                                                // A target row is written only when the non-primary
                                                                // web has a workflow of this name. A workflow that
                                                                // exists only on the source gets a source row and no
                                                                // target row.
                                                                if (otherWorkflow != null)
                                                                {
                                                                    compareTargetSiteWorkflow.Url = otherWorkflow.web.Url;
                                                                    compareTargetSiteWorkflow.SiteId = otherWorkflow.web.ID;
                                                                    compareTargetSiteWorkflow.ServerRelativeUrl = otherWorkflow.web.ServerRelativeUrl;
                                                                    compareTargetSiteWorkflow.SiteUniqueId = otherWorkflow.web.uniqueId;
                                                                    compareTargetSiteWorkflow.jobId = otherWorkflow.web.JobId;
                                                                    compareTargetSiteWorkflow.SiteWorkflowUniqueId = otherWorkflow.uniqueId;
                                                                    compareTargetSiteWorkflow.SiteWorkflowName = otherWorkflow.WorkflowName;


                                                                    details.UniqueId = otherWorkflow.web.uniqueId;
                                                                    details.JobId = otherWorkflow.web.JobId;

                                                                    // The target is linked to the source record only
                                                                    // when the source record's uniqueId is not zero.
                                                                    if (compareSourceSiteWorkflow.uniqueId != 0)
                                                                        compareTargetSiteWorkflow.SourceSiteWorkflow = compareSourceSiteWorkflow;

                                                                    // Joins the differences with commas, then trims the
                                                                    // last comma. For example, ["Title", "Status"]
                                                                    // builds "Title,Status," and stores "Title,Status".
                                                                    // An empty or null list leaves Difference unset.
                                                                    string diff = "";

                                                                    if (details.differences != null)
                                                                    {
                                                                        foreach (string columnValue in details.differences)
                                                                        {
                                                                            diff += columnValue + ",";

                                                                        }
                                                                    }

                                                                    if (diff != "")
                                                                    {
                                                                        string difference = diff.Substring(0, diff.Length - 1);
                                                                        compareTargetSiteWorkflow.Difference = difference;
                                                                    }

                                                                    // Flag is "Different" for one or more differences
                                                                    // and "Same" for an empty list. It stays unset when
                                                                    // no comparison ran.
                                                                    if (details.differences != null)
                                                                    {
                                                                        if (details.differences.Count > 0)
                                                                            compareTargetSiteWorkflow.Flag = "Different";
                                                                        else
                                                                            compareTargetSiteWorkflow.Flag = "Same";
                                                                    }



                                                                    context.TargetSiteWorkflows.Add(compareTargetSiteWorkflow);
                                                                    // Each target row, with its source link, is
                                                                    // committed before the next workflow is processed.
                                                                    await context.SaveChangesAsync();
                                                                }
                                                            }

                                                            otherNodeCount++;
                                                        }
                                                    }
                                                }
                                            }
                                        }

                                        nodeCount++;
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any exception ends the whole comparison loop. Rows saved before it
                            // remain, and the error is logged under the Workflows(Web) label.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Workflows(Web)", ex);
                        }
                    }
                    finally
                    {
                        // Runs after success or a logged failure and commits any pending deletions
                        // or additions. It then records the Workflow node type in
                        // trackerBase.dictionarynodes.
                        context.SaveChanges();
                        trackerBase.dictionarynodes.Add(SPTreeNodeType.Workflow, "Workflows");
                    }
                }
            }
        }
    }
}
