/*
 * Rebuilds the stored web part comparison for sites found across several compare jobs, using the
 * loader's shared state on fun (connection string, node list, agent type, loaded webs). Webs from
 * different jobs are paired by server-relative URL when the agent type is DifferentAgent, and by
 * ID otherwise. For each web part name, the part in the primary job's web becomes one source row.
 * The part of the same name in each non-primary web becomes a target row, linked to that source
 * row and marked with the property differences. Errors are logged rather than thrown, and the node
 * type is always registered once loading ends.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.Windows.Application.Logging;
namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {

        internal partial class SiteWebPartLoader : ITracker, IDisposable
        {

            /// <summary>
            /// Works only from this.fun's lists, not from the web argument, and replaces the whole
            /// previous contents of both comparison tables.
            /// </summary>
            private async Task Load(Core.Models.DataModels.Web web)
            {
                // The context is disposed when loading ends, so every row added below must be
                // saved before then; the finally block does a last save for this reason.
                using (var context = new SharePointContext(this.fun.DBConnectionString.GetConnectionString()))
                {
                    try
                    {
                        // Both tables are cleared first so a reload never mixes old rows with new
                        // ones. The deletes are only marked here and are written by the first
                        // SaveChangesAsync or by the final SaveChanges.
                        context.SourceSiteWebParts.RemoveRange(context.SourceSiteWebParts);
                        context.TargetSiteWebParts.RemoveRange(context.TargetSiteWebParts);

                        // FirstOrDefault yields 0 when no node is primary, so then no web counts
                        // as primary and no source rows are written.
                        int primaryJobID = this.fun.nodeInfoList.Where((SPTreeNodeInformation m) => m.IsPrimary).Select((SPTreeNodeInformation m) => m.JobId).FirstOrDefault();

                        List<Core.Models.DataModels.Web> primaryWebs = new List<Core.Models.DataModels.Web>();
                        List<string> ids = new List<string>();
                        // Without loaded webs both lists stay empty, the loop below does nothing,
                        // and only the clearing and the node registration take effect.
                        if (this.fun.compareDataModelWebs != null)
                        {
                            // The same key choice is repeated in every lookup below, so that ids,
                            // primaryWebs and matchingWebs always agree on which webs belong
                            // together.
                            if (this.fun._agentType == AgentType.DifferentAgent)
                            {
                                ids.AddRange((from item in (this.fun.compareDataModelWebs)
                                              select item.ServerRelativeUrl).ToList());
                            }
                            else
                            {
                                ids.AddRange((from item in (this.fun.compareDataModelWebs)
                                              select item.ID).ToList());
                            }
                            // primaryWebs holds only the primary job's webs; each later source
                            // lookup goes through primaryIndex into this list.
                            primaryWebs.AddRange((from item in (this.fun.compareDataModelWebs)
                                                  where item.JobId == primaryJobID
                                                  select item));
                        }
                        // Deduplicating is needed because the same URL or ID appears once per job.
                        // For example, two jobs holding "/sites/a" give one key, not two.
                        HashSet<string> uniqueIds = new HashSet<string>(ids);
                        ids = null;
                        foreach (string id in uniqueIds)
                        {
                            List<Core.Models.DataModels.Web> matchingWebs = new List<Core.Models.DataModels.Web>();
                            // primaryIndex is -1 when the primary job has no web with this key;
                            // every source step below is then skipped.
                            int primaryIndex = 0;
                            if (this.fun._agentType == AgentType.DifferentAgent)
                            {
                                primaryIndex = primaryWebs.FindIndex((Core.Models.DataModels.Web m) => m.ServerRelativeUrl == id);
                            }
                            else
                            {
                                primaryIndex = primaryWebs.FindIndex((Core.Models.DataModels.Web m) => m.ID == id);
                            }
                            // matchingWebs collects this site's web from every job, primary and
                            // non-primary, in the order of compareDataModelWebs.
                            if (this.fun._agentType == AgentType.DifferentAgent)
                            {
                                matchingWebs.AddRange((from item in (this.fun.compareDataModelWebs)
                                                       where item.ServerRelativeUrl == id
                                                       select item).ToList());
                            }
                            else
                            {
                                matchingWebs.AddRange((from item in (this.fun.compareDataModelWebs)
                                                       where item.ID == id
                                                       select item).ToList());
                            }
                            foreach (Core.Models.DataModels.Web item in matchingWebs)
                            {
                                // Runs once per node sharing the web's job ID, so the body repeats
                                // for each such node.
                                foreach (SPTreeNodeInformation node in this.fun.nodeInfoList.Where((SPTreeNodeInformation m) => m.JobId == item.JobId))
                                {
                                    List<string> webPartNames = new List<string>();
                                    // Names are collected only when this web's WebUsers list is
                                    // non-null; otherwise the name set stays empty and nothing is
                                    // written for this node. The names come from all matching
                                    // webs, so a part present in any job is compared.
                                    if (item.WebUsers != null)
                                    {
                                        foreach (Core.Models.DataModels.Web siteWeb in matchingWebs.Where(w => w.SiteWebParts != null))
                                        {
                                            webPartNames.AddRange((from t in siteWeb.SiteWebParts
                                                                   select t.WebPartName).ToList());
                                        }
                                    }
                                    // A name used in several jobs, or twice in one web, is handled
                                    // once per pass.
                                    HashSet<string> uniqueWebPartNames = new HashSet<string>(webPartNames);
                                    webPartNames = null;
                                    foreach (string webpart in uniqueWebPartNames)
                                    {
                                        // Only the first matching web drives the rows; other webs
                                        // are reached through the inner loop over matchingWebs, so
                                        // each name is not written again for every web.
                                        if (item != matchingWebs[0])
                                        {
                                            continue;
                                        }
                                        // A fresh source row per name; its uniqueId stays 0 unless
                                        // it is added and saved below.
                                        CompareSourceWebPart compareSourceWebPart = new CompareSourceWebPart();
                                        // webpart2 keeps the primary part found in the primary
                                        // pass, so later target passes for the same name can diff
                                        // against it.
                                        Core.Models.DataModels.WebPart webpart2 = null;
                                        // Ordering by "JobId != primaryJobID" puts false first, so
                                        // the primary job's web is handled before any target web.
                                        // The source row is therefore saved before the targets
                                        // that refer to it.
                                        foreach (Core.Models.DataModels.Web web2 in matchingWebs.Where(w => w.SiteWebParts != null).OrderBy(w => w.JobId != primaryJobID))
                                        {
                                            foreach (SPTreeNodeInformation nodeInfo in this.fun.nodeInfoList.Where((SPTreeNodeInformation m) => m.JobId == web2.JobId))
                                            {
                                                // The source row is written only for the primary
                                                // node and only when the primary job has this site.
                                                if (nodeInfo.IsPrimary && !primaryIndex.Equals(-1))
                                                {
                                                    int sourceIndex = 0;
                                                    webpart2 = (from m in primaryWebs[primaryIndex].SiteWebParts
                                                                where m.WebPartName == webpart
                                                                select m).FirstOrDefault();
                                                    sourceIndex = primaryWebs[primaryIndex].SiteWebParts.FindIndex((Core.Models.DataModels.WebPart m) => m.WebPartName == webpart);
                                                    // When the primary web lacks this part, webpart2 is
                                                    // null and no source row exists, so its targets get
                                                    // no differences and no Flag.
                                                    if (!sourceIndex.Equals(-1))
                                                    {
                                                        compareSourceWebPart.Url = webpart2.web.Url;
                                                        compareSourceWebPart.SiteId = webpart2.web.ID;
                                                        compareSourceWebPart.ServerRelativeUrl = webpart2.web.ServerRelativeUrl;
                                                        compareSourceWebPart.SiteUniqueId = webpart2.web.uniqueId;
                                                        compareSourceWebPart.jobId = webpart2.web.JobId;
                                                        compareSourceWebPart.WebPartUniqueId = webpart2.uniqueId;
                                                        compareSourceWebPart.WebPartName = webpart2.WebPartName;
                                                        context.SourceSiteWebParts.Add(compareSourceWebPart);
                                                        // Saving at once, inside the loop, is what lets the
                                                        // target rows below see this source row as stored.
                                                        await context.SaveChangesAsync();
                                                    }
                                                }
                                                // A new details object per node keeps differences
                                                // from one target web from carrying over to the
                                                // next.
                                                ComparisonDetails comparisonDetails = new ComparisonDetails();
                                                comparisonDetails.Type = SPTreeNodeType.CompareSiteWebParts;
                                                CompareTargetWebPart compareTargetWebPart = new CompareTargetWebPart();
                                                Core.Models.DataModels.WebPart webpart3 = new Core.Models.DataModels.WebPart();
                                                // Primary nodes only produce the source row; target
                                                // rows come from non-primary jobs only.
                                                if (!nodeInfo.IsPrimary)
                                                {
                                                    // webpart3 becomes null when this target web has no
                                                    // part of that name; no target row is written then.
                                                    webpart3 = (from m in web2.SiteWebParts
                                                                where m.WebPartName == webpart
                                                                select m).FirstOrDefault();
                                                    int targetIndex = web2.SiteWebParts.FindIndex((Core.Models.DataModels.WebPart m) => m.WebPartName == webpart);
                                                    // Differences are computed only when a primary part
                                                    // exists to compare against.
                                                    if (!primaryIndex.Equals(-1) && webpart2 != null)
                                                    {
                                                        WebPartsViewModel sourceWebPart = new WebPartsViewModel(webpart2);
                                                        WebPartsViewModel targetWebPart = new WebPartsViewModel(webpart3);
                                                        comparisonDetails.differences = sourceWebPart.GetDifference(targetWebPart);
                                                    }
                                                    // The target row's site fields come from the web
                                                    // that owns the part, not from the node.
                                                    if (webpart3 != null)
                                                    {
                                                        compareTargetWebPart.Url = webpart3.web.Url;
                                                        compareTargetWebPart.SiteId = webpart3.web.ID;
                                                        compareTargetWebPart.ServerRelativeUrl = webpart3.web.ServerRelativeUrl;
                                                        compareTargetWebPart.SiteUniqueId = webpart3.web.uniqueId;
                                                        compareTargetWebPart.jobId = webpart3.web.JobId;
                                                        compareTargetWebPart.WebPartUniqueId = webpart3.uniqueId;
                                                        compareTargetWebPart.WebPartName = webpart3.WebPartName;
                                                        // Linking happens only when the source row has a
                                                        // non-zero uniqueId; otherwise the target row is
                                                        // stored without a source.
                                                        if (compareSourceWebPart.uniqueId != 0)
                                                        {
                                                            compareTargetWebPart.SourceWebPart = compareSourceWebPart;
                                                        }
                                                        // The difference names are joined with commas and
                                                        // the trailing comma is cut off. For example,
                                                        // ["Title", "Zone"] builds "Title,Zone," and is
                                                        // stored as "Title,Zone".
                                                        string text = "";
                                                        if (comparisonDetails.differences != null)
                                                        {
                                                            foreach (string differenceName in comparisonDetails.differences)
                                                            {
                                                                text = text + differenceName + ",";
                                                            }
                                                        }
                                                        // An empty or null difference list leaves Difference
                                                        // unset instead of storing an empty string.
                                                        if (text != "")
                                                        {
                                                            string difference = text.Substring(0, text.Length - 1);
                                                            compareTargetWebPart.Difference = difference;
                                                        }
                                                        // Flag is "Same" for an empty list and "Different"
                                                        // otherwise. It stays unset when no comparison ran
                                                        // because no source part existed.
                                                        if (comparisonDetails.differences != null)
                                                        {
                                                            compareTargetWebPart.Flag = ((comparisonDetails.differences.Count <= 0) ? "Same" : "Different");
                                                        }
                                                        // Each target row is saved at once, as the source
                                                        // rows are.
                                                        context.TargetSiteWebParts.Add(compareTargetWebPart);
                                                        await context.SaveChangesAsync();
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception exception)
                    {
                        // Any failure stops the remaining rows but is only logged; rows already
                        // saved stay in the tables.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", exception);
                    }
                    finally
                    {
                        // Writes whatever is still pending, including the table clearing when no
                        // row was ever saved.
                        context.SaveChanges();
                        // Registers the web part node with the label "Web parts" whether loading
                        // succeeded or failed.
                        this.fun.dictionarynodes.Add(SPTreeNodeType.CompareSiteWebParts, "Web parts");
                    }
                }
            }
        }
    }
}
