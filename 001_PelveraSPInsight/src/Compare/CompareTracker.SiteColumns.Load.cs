/*
 * Rebuilds the stored site-column comparison for the webs held in sourceParameter. Both
 * site-column tables are emptied first. Each web key is then grouped across jobs; the key is the
 * server-relative URL when agents differ and the ID otherwise. For each key, the primary job's
 * copy of every column becomes a CompareSourceSiteColumn row. Each non-primary job's copy becomes
 * a CompareTargetSiteColumn row carrying the differences from FieldViewModel.GetDifference, a
 * Same/Different flag and a link to the source row. Rows are saved one at a time through a single
 * SharePointContext, errors are logged rather than rethrown, and the finally block saves once more
 * and registers the site-columns node.
 */
namespace Pelvera.SPInsight.Compare
{
    #region namespace

    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Pelvera.SPInsight;

    using Pelvera.SPInsight.UserControls.Advanced;
    using Pelvera.Windows.Application.Logging;
    using Pelvera.SPInsight.Core;
    using System.Threading.Tasks;
    using Core.Models;
    using Core.Models.DataModels;
    using Core.Models.ViewModels;
    using Core.Compare.DataModels;

    #endregion namespace

    public partial class CompareTracker : IDisposable
    {
        /// <summary>
        /// Class for Site Column Tracking
        /// </summary>
        internal partial class SiteColumnTracker : ITracker, IDisposable
        {
            public async Task Load(Web web)
            {
                // Every comparison row is written inside this one context, which lives for the
                // using block; each added row is saved with its own SaveChangesAsync call before
                // the next is built.
                using (var context = new SharePointContext(sourceParameter.DBConnectionString.GetConnectionString()))
                {
                    try
                    {
                        // Clears both tables in full before reloading, so rows from an earlier
                        // load do not mix with this one; the removals are written by the first
                        // SaveChangesAsync below or, if none runs, by SaveChanges in the finally
                        // block.
                        context.SourceSiteColumns.RemoveRange(context.SourceSiteColumns);
                        context.TargetSiteColumns.RemoveRange(context.TargetSiteColumns);

                        #region Assigning primary job

                        // The job ID of the first node flagged IsPrimary; if no node is flagged,
                        // FirstOrDefault yields 0 and lstWeb only receives webs whose JobId is 0.
                        int primaryJobID = sourceParameter.nodeInfoList.Where(m => m.IsPrimary).Select(m => m.JobId).FirstOrDefault();

                        #endregion Assigning primary job

                        List<Web> lstWeb = new List<Web>();
                        List<string> lDistinctWeb = new List<string>();

                        if (sourceParameter.compareDataModelWebs != null)
                        {
                            // With different agents webs are keyed by ServerRelativeUrl, otherwise
                            // by ID; the same choice is repeated for every lookup below, and field
                            // keys follow it as Name versus Id.
                            if (sourceParameter._agentType == AgentType.DifferentAgent)
                            {
                                lDistinctWeb.AddRange(sourceParameter.compareDataModelWebs.Select(item => item.ServerRelativeUrl).ToList());
                            }
                            else
                            {
                                lDistinctWeb.AddRange(sourceParameter.compareDataModelWebs.Select(item => item.ID).ToList());
                            }
                            // lstWeb keeps only the primary job's webs; index below points into
                            // it, so lstWeb[index] is the primary copy of a web.
                            lstWeb.AddRange(sourceParameter.compareDataModelWebs.Where(item => item.JobId == primaryJobID));
                        }

                        // Collapses the key list so each web is processed once even when several
                        // jobs hold a copy; for example keys /a, /a, /b give two passes.
                        HashSet<string> distinctWeb = new HashSet<string>(lDistinctWeb);
                        lDistinctWeb = null;

                        foreach (string id in distinctWeb)
                        {
                            List<Web> distictWeb = new List<Web>();

                            // index is the position of the primary job's copy of this web in
                            // lstWeb, or -1 when the primary job has no such web; -1 suppresses
                            // both the source row and every difference calculation for this web.
                            var index = sourceParameter._agentType == AgentType.DifferentAgent ? lstWeb.FindIndex(item => item.ServerRelativeUrl == id) : lstWeb.FindIndex(item => item.ID == id);

                            // distictWeb gathers every job's copy of this web, in
                            // compareDataModelWebs order.
                            if (sourceParameter._agentType == AgentType.DifferentAgent)
                            {
                                distictWeb.AddRange(sourceParameter.compareDataModelWebs.Where(item => item.ServerRelativeUrl == id).ToList());
                            }
                            else
                            {
                                distictWeb.AddRange(sourceParameter.compareDataModelWebs.Where(item => item.ID == id).ToList());
                            }

                            foreach (Web siteWeb in distictWeb)
                            {
                                // Pairs each copy with the tree nodes of its job; a copy whose job
                                // has no node is skipped.
                                foreach (SPTreeNodeInformation jobNode in sourceParameter.nodeInfoList)
                                {
                                    if (siteWeb.JobId == jobNode.JobId)
                                    {
                                        List<string> lstFields = new List<string>();

                                        // Keys are collected only when the current copy has
                                        // fields, but they are taken from all copies, so a column
                                        // present in any job is considered; for example primary
                                        // fields A,B and target fields B,C give keys A, B and C.
                                        if (siteWeb.WebFields != null)
                                        {
                                            foreach (Web item in distictWeb.Where(w => w.WebFields != null))
                                            {
                                                if (sourceParameter._agentType == AgentType.DifferentAgent)
                                                {
                                                    lstFields.AddRange(item.WebFields.Select(field => field.Name).ToList());
                                                }
                                                else
                                                {
                                                    lstFields.AddRange(item.WebFields.Select(field => field.Id.ToString()).ToList());
                                                }
                                            }
                                        }

                                        HashSet<string> distinct = new HashSet<string>(lstFields);
                                        lstFields = null;

                                        foreach (string siteColumn in distinct)
                                        {
                                            // Only the first copy in distictWeb continues, so the
                                            // per-column work runs for the web group from that
                                            // copy and not again from each later copy; the inner
                                            // loop still visits every copy.
                                            if (siteWeb == distictWeb[0])
                                            {
                                                // sourceSCol is shared by all target copies of this
                                                // column so each target row can link to the same
                                                // source row.
                                                CompareSourceSiteColumn sourceSCol = new CompareSourceSiteColumn();

                                                // primarySCol starts as an empty SiteColumn and is
                                                // replaced by the primary copy's field, or by null
                                                // when the primary web lacks this column or has no
                                                // field list.
                                                SiteColumn primarySCol = new SiteColumn();

                                                // The primary job's copy is visited first, so
                                                // primarySCol is filled before the other copies
                                                // are compared against it.
                                                foreach (Web targetWeb in distictWeb.OrderBy(w => w.JobId == primaryJobID ? 0 : 1))
                                                {
                                                    foreach (SPTreeNodeInformation node in sourceParameter.nodeInfoList)
                                                    {
                                                        if (node.JobId == targetWeb.JobId)
                                                        {
                                                            // Only the primary job's node with a known index
                                                            // writes a source row; it reads from lstWeb[index],
                                                            // the primary copy found earlier, rather than from
                                                            // targetWeb.
                                                            if (node.IsPrimary && (!index.Equals(-1)))
                                                            {
                                                                if (sourceParameter._agentType == AgentType.DifferentAgent)
                                                                {
                                                                    primarySCol = lstWeb[index].WebFields?.Where(item => item.Name == siteColumn).FirstOrDefault();
                                                                }
                                                                else
                                                                {
                                                                    primarySCol = lstWeb[index].WebFields?.Where(item => item.Id.ToString() == siteColumn).FirstOrDefault();
                                                                }

                                                                // rowIndex repeats the lookup as a position so that
                                                                // a missing field (-1), or a primary web with no
                                                                // field list (?? -1), skips the source row and keeps
                                                                // a null primarySCol from being dereferenced.
                                                                Int32 rowIndex;
                                                                if (sourceParameter._agentType == AgentType.DifferentAgent)
                                                                {
                                                                    rowIndex = lstWeb[index].WebFields?.FindIndex(item => item.Name == siteColumn) ?? -1;
                                                                }
                                                                else
                                                                {
                                                                    rowIndex = lstWeb[index].WebFields?.FindIndex(item => item.Id.ToString() == siteColumn) ?? -1;
                                                                }
                                                                if (!rowIndex.Equals(-1))
                                                                {
                                                                    // Site details come from the column's own Web
                                                                    // reference, not from the copy being iterated.
                                                                    sourceSCol.Url = primarySCol.Web.Url;
                                                                    sourceSCol.SiteId = primarySCol.Web.ID;
                                                                    sourceSCol.ServerRelativeUrl = primarySCol.Web.ServerRelativeUrl;
                                                                    sourceSCol.SiteUniqueId = primarySCol.Web.uniqueId;
                                                                    sourceSCol.jobId = primarySCol.Web.JobId;
                                                                    sourceSCol.SiteColumnId = primarySCol.Id.ToString();
                                                                    sourceSCol.SiteColumnUniqueId = primarySCol.uniqueId;
                                                                    sourceSCol.SiteColumnName = primarySCol.Name;

                                                                    context.SourceSiteColumns.Add(sourceSCol);

                                                                    await context.SaveChangesAsync();
                                                                }
                                                            }

                                                            // A comparison object is built for every node, but
                                                            // only non-primary nodes fill it; its differences
                                                            // feed the target row.
                                                            ComparisonDetails comparison = new ComparisonDetails();
                                                            comparison.Type = SPTreeNodeType.Web_SiteColumns;

                                                            CompareTargetSiteColumn targetSCol = new CompareTargetSiteColumn();

                                                            SiteColumn SCol = new SiteColumn();

                                                            // The primary node stops here; every other job's
                                                            // copy is looked up by the same key and may be null
                                                            // when that job lacks the column.
                                                            if (!node.IsPrimary)
                                                            {
                                                                if (sourceParameter._agentType == AgentType.DifferentAgent)
                                                                {
                                                                    SCol = targetWeb.WebFields?.Where(item => item.Name == siteColumn).FirstOrDefault();
                                                                }
                                                                else
                                                                {
                                                                    SCol = targetWeb.WebFields?.Where(item => item.Id.ToString() == siteColumn).FirstOrDefault();
                                                                }

                                                                // Differences are computed only when the primary web
                                                                // exists and holds this column; otherwise
                                                                // comparison.differences keeps its initial value
                                                                // from new ComparisonDetails().
                                                                if (!index.Equals(-1) && primarySCol != null)
                                                                {
                                                                    FieldViewModel pri = new Core.Models.ViewModels.FieldViewModel(primarySCol);

                                                                    FieldViewModel sec = new FieldViewModel(SCol);

                                                                    comparison.differences = pri.GetDifference(sec);
                                                                }

                                                                // A job lacking the column gets no target row; a
                                                                // column missing from the primary job still produces
                                                                // target rows, only without a source link or
                                                                // computed difference.
                                                                if (SCol != null)
                                                                {
                                                                    targetSCol.Url = SCol.Web.Url;
                                                                    targetSCol.SiteId = SCol.Web.ID;
                                                                    targetSCol.ServerRelativeUrl = SCol.Web.ServerRelativeUrl;
                                                                    targetSCol.SiteUniqueId = SCol.Web.uniqueId;
                                                                    targetSCol.jobId = SCol.Web.JobId;
                                                                    targetSCol.SiteColumnId = SCol.Id.ToString();
                                                                    targetSCol.SiteColumnUniqueId = SCol.uniqueId;
                                                                    targetSCol.SiteColumnName = SCol.Name;

                                                                    comparison.UniqueId = SCol.Web.uniqueId;

                                                                    comparison.JobId = SCol.Web.JobId;

                                                                    // When sourceSCol was never filled and added above,
                                                                    // because the primary web lacks this column, its
                                                                    // uniqueId stays at the default 0 as far as this
                                                                    // code goes, and the target row is stored without a
                                                                    // source link.
                                                                    if (sourceSCol.uniqueId != 0)
                                                                    {
                                                                        targetSCol.SourceSiteColumn = sourceSCol;
                                                                    }

                                                                    // Joins the difference names with commas and drops
                                                                    // the trailing one; for example Type and Required
                                                                    // give "Type,Required,", stored as "Type,Required".
                                                                    // An empty or null list leaves Difference unset.
                                                                    string dif = "";

                                                                    if (comparison.differences != null)
                                                                        foreach (string str in comparison.differences)
                                                                        {
                                                                            dif += str + ",";
                                                                        }
                                                                    if (dif != "")
                                                                    {
                                                                        string value = dif.Substring(0, dif.Length - 1);
                                                                        targetSCol.Difference = value;
                                                                    }

                                                                    // Flag becomes Different for any difference, Same
                                                                    // for an empty list, and stays unset when
                                                                    // differences is null.
                                                                    if (comparison.differences != null)
                                                                    {
                                                                        if (comparison.differences.Count > 0)
                                                                        {
                                                                            targetSCol.Flag = "Different";
                                                                        }
                                                                        else
                                                                        {
                                                                            targetSCol.Flag = "Same";
                                                                        }
                                                                    }

                                                                    // Saving per row means each target row is committed
                                                                    // before the next copy is compared.
                                                                    context.TargetSiteColumns.Add(targetSCol);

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
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure stops the whole load at that point; rows already saved by
                        // earlier SaveChangesAsync calls stay in the tables.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                    }
                    finally
                    {
                        // Runs after success or failure, committing any pending changes, such as
                        // the table removals when no row was saved, then registers the
                        // site-columns node type with its display label.
                        context.SaveChanges();
                        sourceParameter.dictionarynodes.Add(SPTreeNodeType.Web_SiteColumns, "Site columns");
                    }
                }
            }
        }
    }
}
