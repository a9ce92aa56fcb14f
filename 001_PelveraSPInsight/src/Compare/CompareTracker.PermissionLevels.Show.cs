/*
 * Builds the compare view's permission-level tree from the comparison database. It loads four sets
 * of levels (only in source, different, same and only in target), turns those chosen in the view's
 * track-changes filter into flat view-model rows, and groups them by site. The grouping key is the
 * server-relative URL under AgentType.DifferentAgent and the site id otherwise. Each site gets one
 * top-level node whose cells hold the site URL per job column. Its child rows hold one distinct
 * permission level each, with per-job cells and a ComparisonDetails list in the row's Tag. Columns
 * follow the order of trackerBase.nodeInfoList for both site and level rows.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Pelvera.SPInsight.Properties;
using Pelvera.SPInsight.Core.Models;
using Microsoft.VisualBasic;
using Pelvera.SPInsight.UserControls.Advanced;
using System.Data.Entity;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Compare;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        #region Class PermissionLevelTracker
        internal partial class PermissionLevelTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Builds the permission-level tree: one top-level node per site and, under it, one row
            /// per permission level, with one column per entry in trackerBase.nodeInfoList (matched by JobId). Async
            /// void, so callers cannot await it, and any exception ends in the catch below and is
            /// only logged.
            /// </summary>
            internal async void TrackSitePermissionLevels()
            {
                try
                {
                    // When called off the grid's thread, the call is re-posted to the grid's
                    // thread and this invocation returns at once, so the whole rebuild runs on the
                    // thread that owns the control.
                    if (trackerBase._treeGridView.InvokeRequired)
                    {
                        trackerBase._treeGridView.BeginInvoke(new Action(this.TrackSitePermissionLevels));
                        return;
                    }
                    // Existing nodes are cleared first, so each call rebuilds the tree from
                    // scratch rather than appending to the previous result.
                    trackerBase._treeGridView.Nodes.Clear();
                    // The comparer is used below to avoid adding the same source level more than
                    // once when several target entries point at it.
                    ComparePermissionLevelComparer comparer = new ComparePermissionLevelComparer();
                    // The context is disposed at the end of this block, and the deferred queries
                    // at 49 and 50 are only enumerated inside it, at 58 and 148.
                    using (SharePointContext context = new SharePointContext(trackerBase.DBConnectionString.GetConnectionString()))
                    {
                        List<CompareTargetPermissionLevel> differentLevels = new List<CompareTargetPermissionLevel>();
                        List<CompareTargetPermissionLevel> sameLevels = new List<CompareTargetPermissionLevel>();
                        // Source levels with no targeted counterparts, that is, levels found only
                        // on the source side.
                        var sitePermissionLevel = (from source in context.SourceSitePermissionLevels where source.TargetedPermissionLevels.Count == 0 select source).Distinct();
                        // Target levels whose linked source level's uniqueId does not appear among
                        // the source levels, treated here as levels found only on the target side.
                        var siteTarPermissionLevel = (from targetSiteFeature in context.TargetSitePermissionLevels where !(from m in context.SourceSitePermissionLevels select m.uniqueId).Contains(targetSiteFeature.SourcePermissionLevel.uniqueId) select targetSiteFeature).Distinct();
                        // Target levels flagged "Different" that still have a linked source level;
                        // they are materialized into a list at 54.
                        var differentWebFeature = (from m in context.TargetSitePermissionLevels where m.Flag == "Different" && m.SourcePermissionLevel != null select m).AsEnumerable().Select(m => m);
                        // Target levels flagged "Same" that have a linked source level; they are
                        // materialized into a list at 53.
                        var sameWebFeature = (from m in context.TargetSitePermissionLevels where m.Flag == "Same" && m.SourcePermissionLevel != null select m).AsEnumerable().Select(m => m);
                        sameLevels = sameWebFeature.ToList();
                        differentLevels = differentWebFeature.ToList();
                        List<ComparePermissionLevelViewModel> permissionLevels = new List<ComparePermissionLevelViewModel>();
                        // Each category selected in the filter appends its rows, so the categories
                        // combine. The list ends up in this order: source-only, then source/target
                        // pairs for Different, then for Same, then target-only.
                        if (trackerBase._treelistView._trackChangesType.Contains(ShowTrackChangesType.OnlySource))
                        {
                            // Source-only rows carry no Flag or Difference, so they are never
                            // drawn in red and have no difference list in their details.
                            foreach (CompareSourcePermissionLevel sourceLevel in sitePermissionLevel)
                            {
                                ComparePermissionLevelViewModel levelRow = new ComparePermissionLevelViewModel();
                                levelRow.Url = sourceLevel.Url;
                                levelRow.ServerRelativeUrl = sourceLevel.ServerRelativeUrl;
                                levelRow.SiteUniqueId = sourceLevel.SiteUniqueId;
                                levelRow.SiteId = sourceLevel.SiteId;
                                levelRow.PermissionLevelId = sourceLevel.PermissionLevelId;
                                levelRow.PermissionLevelName = sourceLevel.PermissionLevelName;
                                levelRow.PermissionLevelUniqueId = sourceLevel.PermissionLevelUniqueId;
                                levelRow.JobId = sourceLevel.jobId;
                                permissionLevels.Add(levelRow);
                            }
                        }
                        if (trackerBase._treelistView._trackChangesType.Contains(ShowTrackChangesType.Different))
                        {
                            foreach (var level in differentLevels)
                            {
                                if (level != null)
                                {
                                    // The source side of a differing pair is added only if the
                                    // comparer finds no equal row already in the list. For
                                    // example, two target levels sharing one source level produce
                                    // three rows, not four.
                                    if (level.SourcePermissionLevel != null)
                                    {
                                        ComparePermissionLevelViewModel cs1 = new ComparePermissionLevelViewModel();
                                        cs1.Url = level.SourcePermissionLevel.Url;
                                        cs1.ServerRelativeUrl = level.SourcePermissionLevel.ServerRelativeUrl;
                                        cs1.SiteUniqueId = level.SourcePermissionLevel.SiteUniqueId;
                                        cs1.SiteId = level.SourcePermissionLevel.SiteId;
                                        cs1.PermissionLevelId = level.SourcePermissionLevel.PermissionLevelId;
                                        cs1.PermissionLevelName = level.SourcePermissionLevel.PermissionLevelName;
                                        cs1.PermissionLevelUniqueId = level.SourcePermissionLevel.PermissionLevelUniqueId;
                                        cs1.JobId = level.SourcePermissionLevel.jobId;
                                        if (!permissionLevels.Contains(cs1, comparer))
                                        {
                                            permissionLevels.Add(cs1);
                                        }
                                    }
                                    // The target side is always added and carries the Flag and the
                                    // comma-separated Difference text used for colouring and for
                                    // the details list.
                                    ComparePermissionLevelViewModel cs2 = new ComparePermissionLevelViewModel();
                                    cs2.Url = level.Url;
                                    cs2.ServerRelativeUrl = level.ServerRelativeUrl;
                                    cs2.SiteUniqueId = level.SiteUniqueId;
                                    cs2.SiteId = level.SiteId;
                                    cs2.PermissionLevelId = level.PermissionLevelId;
                                    cs2.PermissionLevelName = level.PermissionLevelName;
                                    cs2.PermissionLevelUniqueId = level.PermissionLevelUniqueId;
                                    cs2.JobId = level.jobId;
                                    cs2.Flag = level.Flag;
                                    cs2.Difference = level.Difference;
                                    permissionLevels.Add(cs2);
                                }
                            }
                        }
                        if (trackerBase._treelistView._trackChangesType.Contains(ShowTrackChangesType.Same))
                        {
                            foreach (var level in sameLevels)
                            {
                                if (level != null)
                                {
                                    if (level.SourcePermissionLevel != null)
                                    {
                                        ComparePermissionLevelViewModel cs3 = new ComparePermissionLevelViewModel();
                                        cs3.Url = level.SourcePermissionLevel.Url;
                                        cs3.ServerRelativeUrl = level.SourcePermissionLevel.ServerRelativeUrl;
                                        cs3.SiteUniqueId = level.SourcePermissionLevel.SiteUniqueId;
                                        cs3.SiteId = level.SourcePermissionLevel.SiteId;
                                        cs3.PermissionLevelId = level.SourcePermissionLevel.PermissionLevelId;
                                        cs3.PermissionLevelName = level.SourcePermissionLevel.PermissionLevelName;
                                        cs3.PermissionLevelUniqueId = level.SourcePermissionLevel.PermissionLevelUniqueId;
                                        cs3.JobId = level.SourcePermissionLevel.jobId;
                                        // Same handling as the Different block: the source row is
                                        // deduplicated, and the target row with its flag and
                                        // differences is always added.
                                        if (!permissionLevels.Contains(cs3, comparer))
                                        {
                                            permissionLevels.Add(cs3);
                                        }
                                    }
                                    ComparePermissionLevelViewModel cs4 = new ComparePermissionLevelViewModel();
                                    cs4.Url = level.Url;
                                    cs4.ServerRelativeUrl = level.ServerRelativeUrl;
                                    cs4.SiteUniqueId = level.SiteUniqueId;
                                    cs4.SiteId = level.SiteId;
                                    cs4.PermissionLevelId = level.PermissionLevelId;
                                    cs4.PermissionLevelName = level.PermissionLevelName;
                                    cs4.PermissionLevelUniqueId = level.PermissionLevelUniqueId;
                                    cs4.JobId = level.jobId;
                                    cs4.Flag = level.Flag;
                                    cs4.Difference = level.Difference;
                                    permissionLevels.Add(cs4);
                                }
                            }
                        }
                        if (trackerBase._treelistView._trackChangesType.Contains(ShowTrackChangesType.OnlyTarget))
                        {
                            // Target-only rows keep the target's Flag and Difference values as
                            // stored.
                            foreach (CompareTargetPermissionLevel targetLevel in siteTarPermissionLevel)
                            {
                                ComparePermissionLevelViewModel levelRow = new ComparePermissionLevelViewModel();
                                levelRow.Url = targetLevel.Url;
                                levelRow.ServerRelativeUrl = targetLevel.ServerRelativeUrl;
                                levelRow.SiteUniqueId = targetLevel.SiteUniqueId;
                                levelRow.SiteId = targetLevel.SiteId;
                                levelRow.PermissionLevelId = targetLevel.PermissionLevelId;
                                levelRow.PermissionLevelName = targetLevel.PermissionLevelName;
                                levelRow.PermissionLevelUniqueId = targetLevel.PermissionLevelUniqueId;
                                levelRow.JobId = targetLevel.jobId;
                                levelRow.Flag = targetLevel.Flag;
                                levelRow.Difference = targetLevel.Difference;
                                permissionLevels.Add(levelRow);
                            }
                        }
                        // Collects one site key per row: the server-relative URL under
                        // DifferentAgent, the SiteId otherwise. The HashSet at 176 then removes
                        // repeats, so each site yields a single top-level node.
                        List<string> param = new List<string>();
                        foreach (ComparePermissionLevelViewModel web in permissionLevels)
                        {
                            if (trackerBase._agentType == AgentType.DifferentAgent)
                            {
                                param.Add(web.ServerRelativeUrl);
                            }
                            else
                            {
                                param.Add(web.SiteId);
                            }
                        }
                        HashSet<string> hashSet = new HashSet<string>(param);
                        foreach (string site in hashSet)
                        {
                            List<Web> webs = new List<Web>();
                            if (trackerBase._agentType == AgentType.DifferentAgent)
                            {
                                // Webs are matched to the site by the same kind of key used to
                                // build the set. A site with no matching web still gets an empty
                                // top-level node.
                                webs = trackerBase.compareDataModelWebs.Where(m => m.ServerRelativeUrl == site).AsEnumerable().ToList();
                            }
                            else
                            {
                                webs = trackerBase.compareDataModelWebs.Where(m => m.ID == site).AsEnumerable().ToList();
                            }
                            TreeGridNode siteNode = null;
                            if (trackerBase._treeGridView.InvokeRequired)
                            {
                                // Off the grid's thread the node is added through the WPF
                                // application dispatcher. The call is awaited so siteNode is
                                // assigned before the loop below reads it.
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    siteNode = trackerBase._treeGridView.Nodes.Add("");
                                }));
                            }
                            else
                            {
                                siteNode = trackerBase._treeGridView.Nodes.Add("");
                            }
                            // Every web matched to this site writes its URL into the same site
                            // node, each into the column of the job it belongs to.
                            foreach (Web web in webs)
                            {
                                // i is the column of the site node for the current job. It
                                // advances once per trackerBase.nodeInfoList entry, so columns follow the order of
                                // trackerBase.nodeInfoList.
                                int i = 0;
                                foreach (SPTreeNodeInformation ssp in trackerBase.nodeInfoList)
                                {
                                    if (web.JobId == ssp.JobId)
                                    {
                                        string data = web.Url;
                                        // The site icon is set on every match; the node only ever
                                        // gets this one image.
                                        siteNode.Image = trackerBase._imageList.Images["site"];
                                        DataGridViewCell siteCell = siteNode.Cells[i];
                                        siteCell.Value = data;
                                        // Permission-level rows are built only when the matched
                                        // web has a non-null WebFeatures collection.
                                        if (web.WebFeatures != null)
                                        {
                                            // Level keys are the permission-level name under
                                            // DifferentAgent and the id otherwise. The HashSet
                                            // keeps one entry per key, so a level found in several
                                            // jobs shares a single row.
                                            List<string> para = new List<string>();
                                            foreach (ComparePermissionLevelViewModel permissionLevel in permissionLevels)
                                            {
                                                if (trackerBase._agentType == AgentType.DifferentAgent)
                                                {
                                                    para.Add(permissionLevel.PermissionLevelName);
                                                }
                                                else
                                                {
                                                    para.Add(permissionLevel.PermissionLevelId);
                                                }
                                            }
                                            HashSet<string> hashSetString = new HashSet<string>(para);
                                            foreach (string siteFeature in hashSetString)
                                            {
                                                List<ComparisonDetails> details = new List<ComparisonDetails>();
                                                // Only the first web matched to the site builds
                                                // level rows. Later webs for the same site only fill
                                                // in their site cell, which avoids repeating the
                                                // rows once per job.
                                                if (web != webs[0])
                                                {
                                                    continue;
                                                }
                                                // The column counter restarts for each level row and
                                                // advances once per trackerBase.nodeInfoList entry
                                                // at 297.
                                                int column = 0;
                                                List<ComparePermissionLevelViewModel> samSitePermissionLevel;
                                                if (trackerBase._agentType == AgentType.DifferentAgent)
                                                {
                                                    // Picks the rows for this level key that belong to
                                                    // the current site; these feed the per-job cells of
                                                    // the level row.
                                                    samSitePermissionLevel = permissionLevels.Where(m => m.PermissionLevelName == siteFeature && m.SiteUniqueId.ToString() == site).ToList();
                                                }
                                                else
                                                {
                                                    samSitePermissionLevel = permissionLevels.Where(m => m.PermissionLevelId == siteFeature && m.SiteId == site).ToList();
                                                }
                                                // A level key with no rows for this site produces no
                                                // child node at all.
                                                if (samSitePermissionLevel.Count > 0)
                                                {
                                                    TreeGridNode sitePermissionLevelrow = null;
                                                    if (trackerBase._treeGridView.InvokeRequired)
                                                    {
                                                        await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                                        {
                                                            // Same dispatcher path as for the site node, awaited
                                                            // so the row exists before its cells are written.
                                                            sitePermissionLevelrow = siteNode.Nodes.Add("");
                                                        }));
                                                    }
                                                    else
                                                    {
                                                        sitePermissionLevelrow = siteNode.Nodes.Add("");
                                                    }
                                                    List<SPTreeNodeInformation> jobNodes = trackerBase.nodeInfoList;
                                                    foreach (SPTreeNodeInformation jobNode in jobNodes)
                                                    {
                                                        // All of this level's rows are scanned for every job
                                                        // node. If two rows carry the same JobId, the later
                                                        // one overwrites the cell value, but both add a
                                                        // ComparisonDetails entry.
                                                        var sitePermissionLevelDetails = samSitePermissionLevel;
                                                        foreach (ComparePermissionLevelViewModel levelDetails in sitePermissionLevelDetails)
                                                        {
                                                            // Each job's entry goes in the column for its
                                                            // trackerBase.nodeInfoList position, matching the site columns. A job
                                                            // with no entry leaves its cell empty.
                                                            if (levelDetails.JobId == jobNode.JobId)
                                                            {
                                                                ComparisonDetails comparisonDetails = new ComparisonDetails();
                                                                comparisonDetails.Type = SPTreeNodeType.PermissionLevel;
                                                                comparisonDetails.UniqueId = levelDetails.PermissionLevelUniqueId;
                                                                comparisonDetails.JobId = levelDetails.JobId;
                                                                if (levelDetails.Difference != null)
                                                                {
                                                                    // The stored difference text is split on commas
                                                                    // only, with no trimming; for example "a,b" becomes
                                                                    // ["a", "b"] and "a, b" becomes ["a", " b"]. A null
                                                                    // Difference leaves the differences list unset.
                                                                    comparisonDetails.differences = levelDetails.Difference.Split(new char[] { ',' }).ToList();
                                                                }
                                                                details.Add(comparisonDetails);
                                                                string levelName = levelDetails.PermissionLevelName;
                                                                TreeGridCell cells = sitePermissionLevelrow.Cells[column] as TreeGridCell;
                                                                cells.Value = levelName;
                                                                cells.ImageVisible = true;
                                                                // One "Different" entry in any job turns the whole
                                                                // row's text red, not just that job's cell. A row is
                                                                // never switched back, since no other branch sets
                                                                // the colour.
                                                                if (levelDetails.Flag == "Different")
                                                                    sitePermissionLevelrow.DefaultCellStyle.ForeColor = Color.Red;
                                                            }
                                                        }
                                                        // After each job is handled, its cell shows its
                                                        // image only if a value was written. Jobs with no
                                                        // entry for this level keep a hidden image.
                                                        TreeGridCell cell1 = sitePermissionLevelrow.Cells[column] as TreeGridCell;
                                                        if (cell1.Value != null && cell1.Value != "")
                                                        {
                                                            cell1.ImageVisible = true;
                                                        }
                                                        else
                                                        {
                                                            cell1.ImageVisible = false;
                                                        }
                                                        // The column advances whether or not the job had an
                                                        // entry, so cell positions stay aligned with
                                                        // trackerBase.nodeInfoList. For example, with three
                                                        // jobs and an entry only for the second, only column
                                                        // 1 is filled.
                                                        column++;
                                                    }
                                                    // Details are stored sorted by JobId, so with
                                                    // entries for jobs 3 and 1 the Tag holds job 1
                                                    // first. Anything that reads the row's Tag gets the
                                                    // entries in that order, not in column order.
                                                    details = details.OrderBy(m => m.JobId).ToList();
                                                    sitePermissionLevelrow.Tag = details;
                                                }
                                            }
                                        }
                                    }
                                    // This runs for every trackerBase.nodeInfoList entry, matched
                                    // or not, so each site cell's image visibility reflects
                                    // whether some web wrote a URL into it.
                                    TreeGridCell cell = siteNode.Cells[i] as TreeGridCell;
                                    if (cell.Value != null && cell.Value != "")
                                    {
                                        cell.ImageVisible = true;
                                    }
                                    else
                                    {
                                        cell.ImageVisible = false;
                                    }
                                    // i advances once per job entry; column i of the site node
                                    // lines up with column i of its level rows.
                                    i++;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure, including database errors or a missing cell, is only logged
                    // under these labels. The tree is left as far as it was built, with no message
                    // to the user.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeTrackerForm", "TrackChanges()", new object[] { "SitePermissionLevel", ex });
                }
            }
        }
        #endregion Class PermissionLevelTracker
    }
}
