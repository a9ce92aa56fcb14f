/*
 * Builds the site-column comparison tree. It reads source and target site-column rows from the
 * comparison database and keeps the categories chosen in the tree list view's track-changes
 * filter: new, modified, unmodified and deleted. It turns them into one flat list of view models,
 * then groups that list into tree grid rows, first by site and then by column. Each job gets one
 * grid column by its position in the tracker's job list, so a site node shows each job's web URL
 * and a column row shows each job's column name in the matching cell. Changed rows turn red and
 * carry their per-job difference lists in Tag. Grouping keys are server-relative URL and column
 * name for different agents, and site ID and column ID otherwise.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;
using System.Windows;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteColumnTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Compare Site Column Tracker
            /// </summary>
            public async Task Track(CompareTracker tracker)
            {
                try
                {
                    // Tree grid nodes may only be touched on the thread that created the control,
                    // so a call from another thread re-runs Track there. Invoke returns the
                    // delegate's Task boxed as object, hence the cast, and awaiting it keeps the
                    // caller waiting until the UI-thread run finishes.
                    if (tracker._treeGridView.InvokeRequired)
                    {
                        await (Task)tracker._treeGridView.Invoke(new Func<Task>(() => Track(tracker)));
                        // Without this return the rest of the method would run a second time on
                        // the calling thread.
                        return;
                    }

                    // Starting from an empty grid makes repeated calls rebuild the tree instead of
                    // appending to it.
                    tracker._treeGridView.Nodes.Clear();

                    // Used only to keep source-side view models from being added twice; what
                    // counts as equal is decided inside CompareSiteColumnComparer.
                    CompareSiteColumnComparer comparer = new CompareSiteColumnComparer();

                    // sourceOnlyColumns and targetOnlyColumns are deferred queries that are first
                    // enumerated in the New and Deleted blocks, so those blocks must stay inside
                    // this using scope.
                    using (var context = new SharePointContext(tracker.DBConnectionString.GetConnectionString()))
                    {
                        List<CompareTargetSiteColumn> modifiedSites = new List<CompareTargetSiteColumn>(),
                              unModifiedSites = new List<CompareTargetSiteColumn>();

                        // Source columns that no target row points back to; these exist only on
                        // the source side and are shown as new.
                        var sourceOnlyColumns = context.SourceSiteColumns.Where(source => source.TargetedSiteColumns.Count == 0).Distinct();

                        // Target columns whose linked source uniqueId is absent from every source
                        // column, meaning they exist only on the target side; these are shown as
                        // deleted.
                        var targetOnlyColumns = context.TargetSiteColumns.Where(targetSiteColumn => !context.SourceSiteColumns.Select(sourceSiteColumn => sourceSiteColumn.uniqueId).Contains(targetSiteColumn.SourceSiteColumn.uniqueId)).Distinct();

                        // Target rows that the comparison step flagged "Different". Only rows with
                        // a linked source column are kept, so the source fields can be read below.
                        IEnumerable<CompareTargetSiteColumn> modifiedResults =
                            (from m in context.TargetSiteColumns
                             where m.Flag == "Different" && m.SourceSiteColumn != null
                             select m).AsEnumerable().Select(m => m);

                        // Same filter for rows flagged "Same"; target rows with any other Flag
                        // value fall into neither list.
                        IEnumerable<CompareTargetSiteColumn> unModifiedResults =
                         (from m in context.TargetSiteColumns
                          where m.Flag == "Same" && m.SourceSiteColumn != null
                          select m).AsEnumerable().Select(m => m);

                        // ToList runs both queries here, so the loops below walk fixed snapshots
                        // instead of re-querying the context.
                        modifiedSites = modifiedResults.ToList();

                        unModifiedSites = unModifiedResults.ToList();

                        // Flat list that mixes source and target entries from every enabled
                        // category; all grouping below reads from it.
                        List<CompareSiteColumnViewModel> siteColumnInformation = new List<CompareSiteColumnViewModel>();

                        // Each block runs only if its category is selected in the tree list view's
                        // filter; with nothing selected the list stays empty and the grid gets no
                        // nodes.
                        if (tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.New))
                        {
                            foreach (var siteColumn in sourceOnlyColumns)
                            {
                                // New entries copy only identity fields and leave Flag and
                                // Difference unset, so their rows are not coloured red and their
                                // details carry no difference list.
                                CompareSiteColumnViewModel newColumn = new CompareSiteColumnViewModel();
                                newColumn.Url = siteColumn.Url;
                                newColumn.ServerRelativeUrl = siteColumn.ServerRelativeUrl;
                                newColumn.SiteUniqueId = siteColumn.SiteUniqueId;
                                newColumn.SiteId = siteColumn.SiteId;
                                newColumn.SiteColumnId = siteColumn.SiteColumnId;
                                newColumn.SiteColumnName = siteColumn.SiteColumnName; ;
                                newColumn.SiteColumnUniqueId = siteColumn.SiteColumnUniqueId;
                                newColumn.JobId = siteColumn.jobId; ;
                                siteColumnInformation.Add(newColumn);
                            }
                        }

                        if (tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Modified))
                        {
                            foreach (var modifiedSite in modifiedSites)
                            {
                                // Both null checks skip incomplete rows instead of throwing while
                                // copying fields.
                                if (modifiedSite != null)
                                {
                                    if (modifiedSite.SourceSiteColumn != null)
                                    {
                                        // Adding the source entry lets a row show the source job's
                                        // cell beside the target job's cell when both share the
                                        // same grouping keys.
                                        CompareSiteColumnViewModel sourceColumn = new CompareSiteColumnViewModel();
                                        sourceColumn.Url = modifiedSite.SourceSiteColumn.Url;
                                        sourceColumn.ServerRelativeUrl = modifiedSite.SourceSiteColumn.ServerRelativeUrl;
                                        sourceColumn.SiteUniqueId = modifiedSite.SourceSiteColumn.SiteUniqueId;
                                        sourceColumn.SiteId = modifiedSite.SourceSiteColumn.SiteId;
                                        sourceColumn.SiteColumnId = modifiedSite.SourceSiteColumn.SiteColumnId;
                                        sourceColumn.SiteColumnName = modifiedSite.SourceSiteColumn.SiteColumnName; ;
                                        sourceColumn.SiteColumnUniqueId = modifiedSite.SourceSiteColumn.SiteColumnUniqueId;
                                        sourceColumn.JobId = modifiedSite.SourceSiteColumn.jobId; ;
                                        // Several target rows can link to the same source column,
                                        // one per target job; this check adds that source entry
                                        // only once.
                                        if (!siteColumnInformation.Contains(sourceColumn, comparer))
                                        {
                                            siteColumnInformation.Add(sourceColumn);
                                        }
                                    }

                                    // Unlike the source entry, the target entry keeps Flag and
                                    // Difference, which later decide the red colouring and the
                                    // row's difference list.
                                    CompareSiteColumnViewModel targetColumn = new CompareSiteColumnViewModel();
                                    targetColumn.Url = modifiedSite.Url;
                                    targetColumn.ServerRelativeUrl = modifiedSite.ServerRelativeUrl;
                                    targetColumn.SiteUniqueId = modifiedSite.SiteUniqueId;
                                    targetColumn.SiteId = modifiedSite.SiteId;
                                    targetColumn.SiteColumnId = modifiedSite.SiteColumnId;
                                    targetColumn.SiteColumnName = modifiedSite.SiteColumnName; ;
                                    targetColumn.SiteColumnUniqueId = modifiedSite.SiteColumnUniqueId;
                                    targetColumn.JobId = modifiedSite.jobId; ;
                                    targetColumn.Flag = modifiedSite.Flag;
                                    targetColumn.Difference = modifiedSite.Difference;
                                    siteColumnInformation.Add(targetColumn);
                                }
                            }
                        }

                        // Mirrors the modified block, but because these entries carry Flag "Same",
                        // their rows keep the default text colour.
                        if (tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.UnModified))
                        {
                            foreach (var sites in unModifiedSites)
                            {
                                if (sites != null)
                                {
                                    if (sites.SourceSiteColumn != null)
                                    {
                                        CompareSiteColumnViewModel sourceColumn = new CompareSiteColumnViewModel();
                                        sourceColumn.Url = sites.SourceSiteColumn.Url;
                                        sourceColumn.ServerRelativeUrl = sites.SourceSiteColumn.ServerRelativeUrl;
                                        sourceColumn.SiteUniqueId = sites.SourceSiteColumn.SiteUniqueId;
                                        sourceColumn.SiteId = sites.SourceSiteColumn.SiteId;
                                        sourceColumn.SiteColumnId = sites.SourceSiteColumn.SiteColumnId;
                                        sourceColumn.SiteColumnName = sites.SourceSiteColumn.SiteColumnName; ;
                                        sourceColumn.SiteColumnUniqueId = sites.SourceSiteColumn.SiteColumnUniqueId;
                                        sourceColumn.JobId = sites.SourceSiteColumn.jobId; ;

                                        // A source entry already added by the modified block, or
                                        // by an earlier unchanged row, is not added again.
                                        if (!siteColumnInformation.Contains(sourceColumn, comparer))
                                        {
                                            siteColumnInformation.Add(sourceColumn);
                                        }
                                    }
                                    CompareSiteColumnViewModel targetColumn = new CompareSiteColumnViewModel();
                                    targetColumn.Url = sites.Url;
                                    targetColumn.ServerRelativeUrl = sites.ServerRelativeUrl;
                                    targetColumn.SiteUniqueId = sites.SiteUniqueId;
                                    targetColumn.SiteId = sites.SiteId;
                                    targetColumn.SiteColumnId = sites.SiteColumnId;
                                    targetColumn.SiteColumnName = sites.SiteColumnName; ;
                                    targetColumn.SiteColumnUniqueId = sites.SiteColumnUniqueId;
                                    targetColumn.JobId = sites.jobId; ;
                                    targetColumn.Flag = sites.Flag;
                                    targetColumn.Difference = sites.Difference;
                                    siteColumnInformation.Add(targetColumn);
                                }
                            }
                        }

                        // Deleted entries come from the target side and keep their own Flag and
                        // Difference.
                        if (tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Deleted))
                        {
                            foreach (var deleted in targetOnlyColumns)
                            {
                                CompareSiteColumnViewModel deletedColumn = new CompareSiteColumnViewModel();
                                deletedColumn.Url = deleted.Url;
                                deletedColumn.ServerRelativeUrl = deleted.ServerRelativeUrl;
                                deletedColumn.SiteUniqueId = deleted.SiteUniqueId;
                                deletedColumn.SiteId = deleted.SiteId;
                                deletedColumn.SiteColumnId = deleted.SiteColumnId;
                                deletedColumn.SiteColumnName = deleted.SiteColumnName; ;
                                deletedColumn.SiteColumnUniqueId = deleted.SiteColumnUniqueId;
                                deletedColumn.JobId = deleted.jobId; ;
                                deletedColumn.Flag = deleted.Flag;
                                deletedColumn.Difference = deleted.Difference;
                                siteColumnInformation.Add(deletedColumn);
                            }
                        }

                        // Site grouping key for each entry. The same agent-type choice governs the
                        // web lookup and the column filter further down, so all three must change
                        // together.
                        List<string> siteList = new List<string>();
                        foreach (CompareSiteColumnViewModel siteColumnList in siteColumnInformation)
                        {
                            if (tracker._agentType == AgentType.DifferentAgent)
                                siteList.Add(siteColumnList.ServerRelativeUrl);
                            else
                                siteList.Add(siteColumnList.SiteId);
                        }

                        // The HashSet removes duplicate keys using case-sensitive comparison,
                        // while the lookups below ignore case. Each distinct key here yields one
                        // top-level site node.
                        HashSet<string> siteValues = new HashSet<string>(siteList);

                        foreach (var site in siteValues)
                        {


                            #region Scope

                            // Set once per site key, then shared by every web matched to that key,
                            // so the URLs of all jobs land in one row.
                            TreeGridNode siteNode = null;

                            #endregion

                            #region Pick the sites for current container
                                        List<Web> sortedSites = new List<Web>();

                            // Webs from the tracker's data model whose ServerRelativeUrl or
                            // SiteCollectionID equals the site key, ignoring case. With no match
                            // the site node is still added but stays empty.
                            if (tracker._agentType == AgentType.DifferentAgent)
                            {
                                sortedSites = tracker.compareDataModelWebs.Where(web => string.Compare(web.ServerRelativeUrl, site, StringComparison.CurrentCultureIgnoreCase) == 0).AsEnumerable().ToList();
                            }
                            else
                            {
                                sortedSites = tracker.compareDataModelWebs.Where(web => string.Compare(web.SiteCollectionID, site, StringComparison.CurrentCultureIgnoreCase) == 0).AsEnumerable().ToList();
                            }
                            #endregion

                            #region Site node for current container

                            // When the control reports that it needs invoking, the node is added
                            // through the application dispatcher and the operation is awaited, so
                            // siteNode is set before the loop below reads it.
                            if (tracker._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(delegate
                                {
                                    siteNode = tracker._treeGridView.Nodes.Add("");
                                })).Task;
                            }
                            else
                            {
                                siteNode = tracker._treeGridView.Nodes.Add("");
                            }

                            #endregion

                            #region Loop through the sites and show site columns

                            foreach (var web in sortedSites)
                            {
                                #region Declarations
                                // index is the grid column of the current job. It restarts at 0
                                // for each web and advances once per job, so the n-th job in
                                // nodeInfoList always maps to cell n.
                                int index = 0;
                                #endregion

                                #region For each job, if the site belongs to that job, then display it in the Target column.
                                // Example with jobs [A, B] and webs wA (JobId A) and wB (JobId B).
                                // For wA, cell 0 gets wA.Url and cell 1 is left untouched. For wB,
                                // cell 0 keeps wA.Url and cell 1 gets wB.Url, giving one row with
                                // both URLs.
                                foreach (var job in tracker.nodeInfoList)
                                {
                                    if (web.JobId == job.JobId)
                                    {
                                        string siteNodeText = web.Url;

                                        // Writing the URL into the cell of the job the web belongs
                                        // to keeps each job's data under its own column.
                                        siteNode.Image = tracker._imageList.Images["site"];
                                        var siteCell = siteNode.Cells[index];
                                        siteCell.Value = siteNodeText;

                                        //Show the site columns only if the job has web features component selected
                                        if (web.WebFeatures != null)
                                        {
                                            #region Show site columns in respective columns
                                            // Column grouping key for each entry, built from the
                                            // entries of all sites. Keys belonging to other sites
                                            // add no row here, because the filter below also
                                            // matches the site key.
                                            List<string> siteColumnList = new List<string>();
                                            foreach (CompareSiteColumnViewModel siteColumnInformations in siteColumnInformation)
                                            {
                                                if (tracker._agentType == AgentType.DifferentAgent)
                                                    siteColumnList.Add(siteColumnInformations.SiteColumnName);
                                                else
                                                    siteColumnList.Add(siteColumnInformations.SiteColumnId);
                                            }

                                            // Duplicate keys from the source and target sides, or
                                            // from several jobs, collapse into one candidate row.
                                            HashSet<string> siteColumnValues = new HashSet<string>(siteColumnList);

                                            foreach (var siteColumn in siteColumnValues)
                                            {
                                                #region Scope

                                                TreeGridNode siteColumnRow = null;

                                                #endregion
                                                #region For the current site, pick the site columns
                                                List<CompareSiteColumnViewModel> sortedSiteColumns = new List<CompareSiteColumnViewModel>();
                                                // Rows depend only on the site key and the column
                                                // key, not on the web, so they are built only while
                                                // handling the first matched web; repeating them for
                                                // later webs would add duplicate rows.
                                                if (web == sortedSites[0])
                                                {
                                                    // columnIndex plays the same role for the column row
                                                    // that index plays for the site node: one grid
                                                    // column per job, in nodeInfoList order.
                                                    int columnIndex = 0;

                                                    // Entries for this column key on this site, both
                                                    // keys compared ignoring case; the matches can
                                                    // belong to different jobs and come from either
                                                    // side.
                                                    if (tracker._agentType == AgentType.DifferentAgent)
                                                        sortedSiteColumns = siteColumnInformation.Where(siteColumnCompare => string.Compare(siteColumn, siteColumnCompare.SiteColumnName, StringComparison.CurrentCultureIgnoreCase) == 0 && string.Compare(site, siteColumnCompare.ServerRelativeUrl, StringComparison.CurrentCultureIgnoreCase) == 0).ToList();
                                                    else
                                                        sortedSiteColumns = siteColumnInformation.Where(siteColumnCompare => string.Compare(siteColumn, siteColumnCompare.SiteColumnId, StringComparison.CurrentCultureIgnoreCase) == 0 && string.Compare(site, siteColumnCompare.SiteId, StringComparison.CurrentCultureIgnoreCase) == 0).ToList();

                                                    // A column key with no entry for this site adds no
                                                    // row.
                                                    if (sortedSiteColumns.Count > 0)
                                                    {
                                                        #region Site column node

                                                        if (tracker._treeGridView.InvokeRequired)
                                                        {
                                                            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(delegate
                                                            {
                                                                siteColumnRow = siteNode.Nodes.Add("");
                                                            })).Task;
                                                        }
                                                        else
                                                        {
                                                            siteColumnRow = siteNode.Nodes.Add("");
                                                        }

                                                        #endregion

                                                        #region For each job, if the site column in the list has the same job id, then set the siteColumnName in this iteration

                                                        // Collects one ComparisonDetails per matching entry
                                                        // across all jobs; the list ends up on the row's
                                                        // Tag.
                                                        List<ComparisonDetails> differences = new List<ComparisonDetails>();

                                                        foreach (var jobInformation in tracker.nodeInfoList)
                                                        {

                                                            foreach (CompareSiteColumnViewModel siteColumnInformations in sortedSiteColumns)
                                                            {
                                                                // An entry lands in the cell of the job it belongs
                                                                // to. If two entries share a job, the later one
                                                                // overwrites the cell text, but both are still added
                                                                // to differences.
                                                                if (siteColumnInformations.JobId == jobInformation.JobId)
                                                                {

                                                                    ComparisonDetails descriptions = new ComparisonDetails();
                                                                    descriptions.Type = SPTreeNodeType.Field;
                                                                    descriptions.UniqueId = siteColumnInformations.SiteColumnUniqueId;
                                                                    descriptions.JobId = siteColumnInformations.JobId;

                                                                    if (siteColumnInformations.Difference != null)
                                                                    {
                                                                        // Difference holds comma-separated names, so
                                                                        // "Title,Required" becomes ["Title", "Required"].
                                                                        // When Difference is null, as for new entries, the
                                                                        // list stays unset.
                                                                        descriptions.differences = siteColumnInformations.Difference.Split(',').ToList();
                                                                    }
                                                                    differences.Add(descriptions);

                                                                    string siteColumnText = siteColumnInformations.SiteColumnName;
                                                                    TreeGridCell siteColumnCell = siteColumnRow.Cells[columnIndex] as TreeGridCell;

                                                                    siteColumnRow.Image = tracker._imageList.Images["Field"];
                                                                    siteColumnCell.Value = siteColumnText;

                                                                    // A single "Different" entry turns the whole row
                                                                    // red; nothing resets the colour for that row
                                                                    // afterwards.
                                                                    if (siteColumnInformations.Flag == "Different")
                                                                        siteColumnRow.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                                }
                                                            }

                                                            #region For the current node, set the image visibility and increment for the iteration
                                                            // The Field image shows only in job cells that
                                                            // received a column name.
                                                            TreeGridCell treeGridCelany = siteColumnRow.Cells[columnIndex] as TreeGridCell;

                                                            if (treeGridCelany.Value != null && treeGridCelany.Value != "")
                                                            {
                                                                treeGridCelany.ImageVisible = true;
                                                            }
                                                            else
                                                            {
                                                                treeGridCelany.ImageVisible = false;
                                                            }

                                                            #endregion
                                                            // Advances even when the job had no entry, so later
                                                            // jobs keep their fixed column.
                                                            columnIndex++;
                                                        }
                                                        #endregion
                                                        // Sorting by JobId orders the details by job id,
                                                        // which does not have to match the cell order taken
                                                        // from nodeInfoList.
                                                        differences = differences.OrderBy(m => m.JobId).ToList();
                                                        // Downstream code can read the row's per-job
                                                        // differences from Tag.
                                                        siteColumnRow.Tag = differences;
                                                    }
                                                }
                                                #endregion
                                            }
                                            #endregion
                                        }
                                    }

                                    #region For the current node, set the image visibility.
                                    // Runs for every job, matched or not, so a cell filled by an
                                    // earlier web of the same site keeps its image visible.
                                    TreeGridCell treeGridCell = siteNode.Cells[index] as TreeGridCell;

                                    if (treeGridCell.Value != null && treeGridCell.Value != "")
                                    {
                                        treeGridCell.ImageVisible = true;
                                    }
                                    else
                                    {
                                        treeGridCell.ImageVisible = false;
                                    }
                                    #endregion
                                    // Moves on to the next job's column whether or not this job
                                    // matched the web.
                                    index++;
                                }
                                #endregion
                            }
                            #endregion
                        }
                    }
                }
                catch (Exception)
                {
                    // Exceptions reach the caller unchanged.
                    throw;
                }
            }

        }
    }
}
