/*
 * Fills the compare tree grid with site rows built from the stored source-site and target-site
 * comparison records. TrackChanges starts LoadTrackedSitesAsync. That method moves to the grid's
 * UI thread, clears the grid and queries the SharePointContext. It then turns the records into
 * CompareSiteViewModel entries for each category enabled in _trackChangesType, groups them by a
 * site key and writes each entry into the column of its job. The grid, image list, agent type, job
 * list (nodeInfoList) and connection string all belong to the outer CompareTracker instance, so
 * its rows and columns must already match nodeInfoList.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Data.Entity;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using System.Threading.Tasks;
using System.Windows;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteTracker : Core.Compare.ITracker, IDisposable
        {
            /// <summary>
            /// Starts the rebuild without awaiting it, so this returns while the grid may still be
            /// filling. The task is held only in a local, and failures are logged inside
            /// LoadTrackedSitesAsync rather than surfacing to the caller.
            /// </summary>
            public void TrackChanges()
            {
                var rebuild = LoadTrackedSitesAsync();
            }

            /// <summary>
            /// Rebuilds the site grid from the compare tables: one row per distinct site key, one
            /// column per job, with the per-job differences kept in the row's Tag. Which categories
            /// appear depends on the flags in _trackChangesType. Any exception is logged and leaves
            /// the grid as far as it got.
            /// </summary>
            private async Task LoadTrackedSitesAsync()
            {
                try
                {
                    // Off the UI thread, the method re-runs itself through Control.Invoke, which
                    // hands back the Task started on the UI thread. Awaiting that task and
                    // returning keeps all grid work on the UI thread and keeps this call from
                    // doing the work a second time.
                    if (_compareTracker._treeGridView.InvokeRequired)
                    {
                        await (Task)_compareTracker._treeGridView.Invoke(new Func<Task>(LoadTrackedSitesAsync));
                        return;
                    }
                    // Clearing first makes every call replace the rows instead of appending to
                    // them. Because it happens before the database is opened, a failure later
                    // still leaves an emptied or partly filled grid.
                    _compareTracker._treeGridView.Nodes.Clear();
                    // Used only to skip a source-side entry that siteList already holds by
                    // CompareSiteComparer's equality; target-side entries are added with no such
                    // check.
                    CompareSiteComparer siteComparer = new CompareSiteComparer();
                    // The context must stay open through the category loops because the two
                    // IQueryable sets below only run when those loops enumerate them.
                    using (SharePointContext context = new SharePointContext(_compareTracker.DBConnectionString.GetConnectionString()))
                    {
                        List<CompareTargetSite> differentTargetSiteList = new List<CompareTargetSite>();
                        List<CompareTargetSite> sameTargetSiteList = new List<CompareTargetSite>();
                        // Source sites whose uniqueId is not the SourceSite.uniqueId of any target
                        // record, meaning sites with no counterpart on the target side. They are
                        // listed under the SiteDeleted option.
                        IQueryable<CompareSourceSite> existingSourceSiteId = context.SourceSites.Where(sourcesite => !context.TargetSites.Select(x => x.SourceSite.uniqueId).Contains(sourcesite.uniqueId));
                        // The reverse set: target records whose linked source uniqueId is not
                        // among the source sites. They are listed under the SiteNew option.
                        IQueryable<CompareTargetSite> sourceSiteTobeDeleted = context.TargetSites.Where(targetSite => !context.SourceSites.Select(x => x.uniqueId).Contains(targetSite.SourceSite.uniqueId));
                        // Both flag queries keep only records that have a linked SourceSite and
                        // are run into lists straight away, unlike the two deferred queries above.
                        IEnumerable<CompareTargetSite> differentTargetSites = context.TargetSites.Where(m => m.Flag == "Different" && m.SourceSite != null).AsEnumerable().Select(m => m);
                        IEnumerable<CompareTargetSite> sameTargetSites = context.TargetSites.Where(m => m.Flag == "Same" && m.SourceSite != null).AsEnumerable().Select(m => m);
                        differentTargetSiteList = differentTargetSites.ToList();
                        sameTargetSiteList = sameTargetSites.ToList();
                        List<CompareSiteViewModel> siteList = new List<CompareSiteViewModel>();
                        // Source-only entries get no Flag or Difference, so their row is never
                        // coloured red and their details carry no difference list.
                        if (_compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.SiteDeleted))
                        {
                            foreach (CompareSourceSite compareSourceSite in existingSourceSiteId)
                            {
                                CompareSiteViewModel item = new CompareSiteViewModel
                                {
                                    Url = compareSourceSite.Url,
                                    ServerRelativeUrl = compareSourceSite.ServerRelativeUrl,
                                    Id = compareSourceSite.SiteId,
                                    SiteUniqueId = compareSourceSite.SiteUniqueId,
                                    JobId = compareSourceSite.jobId
                                };
                                siteList.Add(item);
                            }
                        }
                        if (_compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.AllTrackChanges))
                        {
                            // Each Different record adds up to two entries. The first is its
                            // source site, added once thanks to the comparer check. The second is
                            // the record itself with Flag and Difference, so both ends of a pair
                            // land in one row when their keys match.
                            foreach (CompareTargetSite compareTargetSite in differentTargetSiteList)
                            {
                                if (compareTargetSite != null)
                                {
                                    if (compareTargetSite.SourceSite != null)
                                    {
                                        CompareSiteViewModel compareSiteViewModel = new CompareSiteViewModel
                                        {
                                            Url = compareTargetSite.SourceSite.Url,
                                            ServerRelativeUrl = compareTargetSite.SourceSite.ServerRelativeUrl,
                                            Id = compareTargetSite.SourceSite.SiteId,
                                            SiteUniqueId = compareTargetSite.SourceSite.SiteUniqueId,
                                            JobId = compareTargetSite.SourceSite.jobId
                                        };
                                        if (!siteList.Contains(compareSiteViewModel, siteComparer))
                                        {
                                            siteList.Add(compareSiteViewModel);
                                        }
                                    }
                                    CompareSiteViewModel item2 = new CompareSiteViewModel
                                    {
                                        Url = compareTargetSite.Url,
                                        ServerRelativeUrl = compareTargetSite.ServerRelativeUrl,
                                        Id = compareTargetSite.SiteId,
                                        JobId = compareTargetSite.jobId,
                                        Difference = compareTargetSite.Difference,
                                        Flag = compareTargetSite.Flag,
                                        SiteUniqueId = compareTargetSite.SiteUniqueId
                                    };
                                    siteList.Add(item2);
                                }
                            }
                        }
                        // Works like the Different branch but for records flagged Same. Their
                        // entries keep Flag "Same", so these entries never turn a row red.
                        if (_compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.ModifiedAndNewSite))
                        {
                            foreach (CompareTargetSite compareTargetSite2 in sameTargetSiteList)
                            {
                                if (compareTargetSite2 != null)
                                {
                                    if (compareTargetSite2.SourceSite != null)
                                    {
                                        CompareSiteViewModel compareSiteViewModel2 = new CompareSiteViewModel
                                        {
                                            Url = compareTargetSite2.SourceSite.Url,
                                            ServerRelativeUrl = compareTargetSite2.SourceSite.ServerRelativeUrl,
                                            Id = compareTargetSite2.SourceSite.SiteId,
                                            SiteUniqueId = compareTargetSite2.SourceSite.SiteUniqueId,
                                            JobId = compareTargetSite2.SourceSite.jobId
                                        };
                                        if (!siteList.Contains(compareSiteViewModel2, siteComparer))
                                        {
                                            siteList.Add(compareSiteViewModel2);
                                        }
                                    }
                                    CompareSiteViewModel item3 = new CompareSiteViewModel
                                    {
                                        Url = compareTargetSite2.Url,
                                        ServerRelativeUrl = compareTargetSite2.ServerRelativeUrl,
                                        Id = compareTargetSite2.SiteId,
                                        JobId = compareTargetSite2.jobId,
                                        Difference = compareTargetSite2.Difference,
                                        Flag = compareTargetSite2.Flag,
                                        SiteUniqueId = compareTargetSite2.SiteUniqueId
                                    };
                                    siteList.Add(item3);
                                }
                            }
                        }
                        // Entries here come straight from the target records, with no source-side
                        // entry added.
                        if (_compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.SiteNew))
                        {
                            foreach (CompareTargetSite compareTargetSite3 in sourceSiteTobeDeleted)
                            {
                                CompareSiteViewModel item4 = new CompareSiteViewModel
                                {
                                    Url = compareTargetSite3.Url,
                                    ServerRelativeUrl = compareTargetSite3.ServerRelativeUrl,
                                    Id = compareTargetSite3.SiteId,
                                    JobId = compareTargetSite3.jobId,
                                    Flag = compareTargetSite3.Flag,
                                    Difference = compareTargetSite3.Difference,
                                    SiteUniqueId = compareTargetSite3.SiteUniqueId
                                };
                                siteList.Add(item4);
                            }
                        }
                        // With DifferentAgent, rows are keyed by ServerRelativeUrl, otherwise by
                        // Id. The same choice is made again when matchingSites is built, so the
                        // two places must change together.
                        List<string> siteKeys = new List<string>();
                        foreach (CompareSiteViewModel compareSiteViewModel3 in siteList)
                        {
                            if (_compareTracker._agentType == AgentType.DifferentAgent)
                            {
                                siteKeys.Add(compareSiteViewModel3.ServerRelativeUrl);
                            }
                            else
                            {
                                siteKeys.Add(compareSiteViewModel3.Id);
                            }
                        }
                        // The HashSet drops duplicate keys so each key yields one row. Its
                        // enumeration order is not guaranteed to follow siteList's order.
                        HashSet<string> uniqueSiteKeys = new HashSet<string>(siteKeys);
                        foreach (string site in uniqueSiteKeys)
                        {
                            List<ComparisonDetails> comparisonDetailsList = new List<ComparisonDetails>();
                            List<CompareSiteViewModel> matchingSites = new List<CompareSiteViewModel>();
                            if (_compareTracker._agentType == AgentType.DifferentAgent)
                            {
                                matchingSites = siteList.Where(x => x.ServerRelativeUrl == site).AsEnumerable().ToList();
                            }
                            else
                            {
                                matchingSites = siteList.Where(x => x.Id == site).AsEnumerable().ToList();
                            }
                            TreeGridNode siteNode = null;
                            // Both branches add one empty root node for the key. The
                            // InvokeRequired branch posts through the WPF dispatcher instead of
                            // the WinForms control.
                            if (_compareTracker._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    siteNode = _compareTracker._treeGridView.Nodes.Add("");
                                }));
                            }
                            else
                            {
                                siteNode = _compareTracker._treeGridView.Nodes.Add("");
                            }
                            foreach (CompareSiteViewModel compareSiteViewModel4 in matchingSites)
                            {
                                // num is the column index and restarts for every entry, so column
                                // n always belongs to the nth job in nodeInfoList. For example,
                                // with jobs [7, 9], a source entry of job 7 fills cell 0 and a
                                // target entry of job 9 fills cell 1 of the same row.
                                int num = 0;
                                foreach (SPTreeNodeInformation sptreeNodeInformation in _compareTracker.nodeInfoList)
                                {
                                    // An entry whose JobId matches no listed job writes no cell
                                    // and adds no details. If two entries in a row share a job,
                                    // the later one in siteList overwrites the cell text, while
                                    // both stay in the details list.
                                    if (compareSiteViewModel4.JobId == sptreeNodeInformation.JobId)
                                    {
                                        ComparisonDetails comparisonDetails = new ComparisonDetails();
                                        comparisonDetails.Type = SPTreeNodeType.SiteLink;
                                        comparisonDetails.UniqueId = compareSiteViewModel4.SiteUniqueId;
                                        comparisonDetails.JobId = compareSiteViewModel4.JobId;
                                        if (compareSiteViewModel4.Difference != null)
                                        {
                                            // Difference is a comma-separated string, so "a,b"
                                            // becomes ["a","b"]. Source-side entries have a null
                                            // Difference and leave differences as constructed.
                                            comparisonDetails.differences = compareSiteViewModel4.Difference.Split(new char[]
                                            {
                                                ','
                                            }).ToList<string>();
                                        }
                                        comparisonDetailsList.Add(comparisonDetails);
                                        string siteUrl = compareSiteViewModel4.Url;
                                        siteNode.Image = _compareTracker._imageList.Images["site"];
                                        System.Windows.Forms.DataGridViewCell dataGridViewCell = siteNode.Cells[num];
                                        dataGridViewCell.Value = siteUrl;
                                        // The colour is set on the row's default style, so a
                                        // single Different entry turns the whole row red.
                                        if (compareSiteViewModel4.Flag == "Different")
                                        {
                                            siteNode.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                        }
                                    }
                                    // Runs for every job column, matched or not. The icon shows
                                    // only while the cell holds non-empty text, and a cell filled
                                    // by an earlier entry stays visible.
                                    TreeGridCell treeGridCell = siteNode.Cells[num] as TreeGridCell;
                                    if (treeGridCell.Value != null && !Equals(treeGridCell.Value, ""))
                                    {
                                        treeGridCell.ImageVisible = true;
                                    }
                                    else
                                    {
                                        treeGridCell.ImageVisible = false;
                                    }
                                    num++;
                                }
                            }
                            // OrderBy is stable, so entries with equal JobId keep their siteList
                            // order while the list as a whole follows job order.
                            comparisonDetailsList = comparisonDetailsList.OrderBy((ComparisonDetails m) => m.JobId).ToList<ComparisonDetails>();
                            siteNode.Tag = comparisonDetailsList;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The log entry names TrackChanges() as the operation. Rows added before the
                    // failure remain in the grid.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "SiteTracker", new object[] { "TrackChanges()", ex });
                }
            }
        }
    }
}
