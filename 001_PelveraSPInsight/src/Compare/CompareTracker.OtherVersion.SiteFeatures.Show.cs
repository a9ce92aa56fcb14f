/*
 * Builds the site-feature comparison tree: it reads source and target site features from the
 * database, turns the ones that fit the selected change kinds into flat view models, then groups
 * them by site and writes one tree row per site with one child row per feature. Each job in the
 * tracker's nodeInfoList gets its own grid column. State is shared through the enclosing tracker:
 * the grid, the selected change kinds, the agent type, the loaded webs, the job list and the image
 * list. The grid is cleared before the rebuild, and any exception is logged and swallowed, so a
 * failure can leave a partly built tree.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Serialization;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        #region Private methods

        internal partial class SiteFeatureTracker : ITracker, IDisposable
        {
            /// <summary>
            /// parentWeb is only passed along when the call is re-dispatched to the UI thread; the
            /// rows are built from the tracker's loaded data.
            /// </summary>
            async public Task Load(Web parentWeb)
            {
                try
                {
                    // When called off the grid's thread, the whole method runs again on that
                    // thread through Invoke. Invoke returns the Task of the re-entered Load, which
                    // is awaited so the caller finishes only when the UI-thread load does. The
                    // return keeps the background pass from touching the grid.
                    if (tracker._treeGridView.InvokeRequired)
                    {
                        await (Task)tracker._treeGridView.Invoke(new Func<Task>(() => Load(parentWeb)));
                        return;
                    }
                    // Used below to skip a source-side row when the list already holds one equal
                    // to it, as this comparer defines equality.
                    CompareSiteFeatureComparer siteFeatureComparer = new CompareSiteFeatureComparer();
                    // Clearing first makes each call rebuild the tree instead of appending to rows
                    // left by an earlier load.
                    tracker._treeGridView.Nodes.Clear();
                    // The context is disposed at the end of this block, and the two IQueryable
                    // results below are enumerated lazily inside the branches, so every use of
                    // them must stay inside this using.
                    using (SharePointContext context = new SharePointContext(tracker.DBConnectionString.GetConnectionString()))
                    {
                        List<CompareTargetSiteFeature> siteFeaturesToBeDeleted = new List<CompareTargetSiteFeature>();
                        List<CompareTargetSiteFeature> siteFeaturesDifferences = new List<CompareTargetSiteFeature>();
                        // Added means source features with no targeted counterpart, found by
                        // TargetedSiteFeatures.Count == 0. The query is deferred and only runs if
                        // the Added branch enumerates it.
                        IQueryable<CompareSourceSiteFeature> siteFeaturesToBeAdded = (from source in context.SourceSiteFeatures
                                                                                      where source.TargetedSiteFeatures.Count == 0
                                                                                      select source).Distinct();

                        // Matching means target rows whose linked source feature's uniqueId
                        // appears among all source uniqueIds. The query is deferred like the Added
                        // one.
                        IQueryable<CompareTargetSiteFeature> siteFeaturesMatched = (from targetSiteFeature in context.TargetSiteFeatures
                                                                                    where (from sourceSiteFeature in context.SourceSiteFeatures
                                                                                            select sourceSiteFeature.uniqueId)
                                                                                           .Contains(targetSiteFeature.SourceSiteFeature.uniqueId)
                                                                                    select targetSiteFeature).Distinct();

                        // The filter runs in the database. AsEnumerable moves the rest into
                        // memory, where Select(m => m) passes each row through unchanged. Rows
                        // without a linked source feature are excluded here.
                        var siteFeatureDifferenceList = (from m in context.TargetSiteFeatures
                                                         where m.Flag == "Different" && m.SourceSiteFeature != null
                                                         select m).AsEnumerable().Select(m => m);

                        // Same filter as above, but for rows flagged "Same".
                        var siteFeatureSameList = (from m in context.TargetSiteFeatures
                                                   where m.Flag == "Same" && m.SourceSiteFeature != null
                                                   select m).AsEnumerable().Select(m => m);


                        // Both lists are materialized here, so these two queries run whatever
                        // change kinds are selected. The Deleted branch below iterates the
                        // "Same"-flagged rows held in siteFeaturesToBeDeleted.
                        siteFeaturesToBeDeleted = siteFeatureSameList.ToList();
                        siteFeaturesDifferences = siteFeatureDifferenceList.ToList();
                        // A flat list of every row to draw. Each branch appends to it
                        // independently, so one feature can arrive through more than one selected
                        // branch.
                        List<CompareSiteFeatureViewModel> siteFeatures = new List<CompareSiteFeatureViewModel>();

                        // _trackChangesType holds the change kinds currently selected for display.
                        // Each of the four checks adds its own rows.
                        if (tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Added))
                        {
                            foreach (CompareSourceSiteFeature siteFeature in siteFeaturesToBeAdded)
                            {
                                // Added rows copy no Flag or Difference, so they draw in the
                                // default colour and carry no differences list.
                                CompareSiteFeatureViewModel tempSiteFeature = new CompareSiteFeatureViewModel();
                                tempSiteFeature.Url = siteFeature.Url;
                                tempSiteFeature.ServerRelativeUrl = siteFeature.ServerRelativeUrl;
                                tempSiteFeature.SiteUniqueId = siteFeature.SiteUniqueId;
                                tempSiteFeature.SiteId = siteFeature.SiteId;
                                tempSiteFeature.SiteFeatureId = siteFeature.SiteFeatureId;
                                tempSiteFeature.SiteFeatureName = siteFeature.SiteFeatureName;
                                tempSiteFeature.SiteFeatureUniqueId = siteFeature.SiteFeatureUniqueId;
                                tempSiteFeature.JobId = siteFeature.jobId;

                                siteFeatures.Add(tempSiteFeature);
                            }
                        }

                        if (tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Different))
                        {
                            foreach (CompareTargetSiteFeature siteFeature in siteFeaturesDifferences)
                            {
                                // The query already drops rows with no source feature, so the
                                // inner branch runs for each row reaching here. The null checks
                                // only guard the property reads.
                                if (siteFeature != null)
                                {
                                    if (siteFeature.SourceSiteFeature != null)
                                    {
                                        // The source side of a changed feature is added once. For
                                        // example, two target rows from different jobs linked to
                                        // the same source give one source row plus two target
                                        // rows, as long as the comparer treats the two source
                                        // copies as equal.
                                        CompareSiteFeatureViewModel differenceSiteFeature = new CompareSiteFeatureViewModel();
                                        differenceSiteFeature.Url = siteFeature.SourceSiteFeature.Url;
                                        differenceSiteFeature.ServerRelativeUrl = siteFeature.SourceSiteFeature.ServerRelativeUrl;
                                        differenceSiteFeature.SiteUniqueId = siteFeature.SourceSiteFeature.SiteUniqueId;
                                        differenceSiteFeature.SiteId = siteFeature.SourceSiteFeature.SiteId;
                                        differenceSiteFeature.SiteFeatureId = siteFeature.SourceSiteFeature.SiteFeatureId;
                                        differenceSiteFeature.SiteFeatureName = siteFeature.SourceSiteFeature.SiteFeatureName;
                                        differenceSiteFeature.SiteFeatureUniqueId = siteFeature.SourceSiteFeature.SiteFeatureUniqueId;
                                        differenceSiteFeature.JobId = siteFeature.SourceSiteFeature.jobId;

                                        if (!siteFeatures.Contains(differenceSiteFeature, siteFeatureComparer))
                                        {
                                            siteFeatures.Add(differenceSiteFeature);
                                        }
                                    }

                                    // The target row keeps Flag and Difference. These later turn
                                    // the grid row red and fill the per-job differences list.
                                    CompareSiteFeatureViewModel tempSiteFeature = new CompareSiteFeatureViewModel();
                                    tempSiteFeature.Url = siteFeature.Url;
                                    tempSiteFeature.ServerRelativeUrl = siteFeature.ServerRelativeUrl;
                                    tempSiteFeature.SiteUniqueId = siteFeature.SiteUniqueId;
                                    tempSiteFeature.SiteId = siteFeature.SiteId;
                                    tempSiteFeature.SiteFeatureId = siteFeature.SiteFeatureId;
                                    tempSiteFeature.SiteFeatureName = siteFeature.SiteFeatureName;
                                    tempSiteFeature.SiteFeatureUniqueId = siteFeature.SiteFeatureUniqueId;
                                    tempSiteFeature.JobId = siteFeature.jobId;
                                    tempSiteFeature.Flag = siteFeature.Flag;
                                    tempSiteFeature.Difference = siteFeature.Difference;

                                    siteFeatures.Add(tempSiteFeature);
                                }
                            }
                        }

                        if (tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Deleted))
                        {
                            foreach (CompareTargetSiteFeature siteFeature in siteFeaturesToBeDeleted)
                            {
                                if (siteFeature != null)
                                {
                                    if (siteFeature.SourceSiteFeature != null)
                                    {
                                        // Same as the Different branch: one source-side row per
                                        // distinct source feature, then the target row itself.
                                        CompareSiteFeatureViewModel deletedSiteFeature = new CompareSiteFeatureViewModel();
                                        deletedSiteFeature.Url = siteFeature.SourceSiteFeature.Url;
                                        deletedSiteFeature.ServerRelativeUrl = siteFeature.SourceSiteFeature.ServerRelativeUrl;
                                        deletedSiteFeature.SiteUniqueId = siteFeature.SourceSiteFeature.SiteUniqueId;
                                        deletedSiteFeature.SiteId = siteFeature.SourceSiteFeature.SiteId;
                                        deletedSiteFeature.SiteFeatureId = siteFeature.SourceSiteFeature.SiteFeatureId;
                                        deletedSiteFeature.SiteFeatureName = siteFeature.SourceSiteFeature.SiteFeatureName;
                                        deletedSiteFeature.SiteFeatureUniqueId = siteFeature.SourceSiteFeature.SiteFeatureUniqueId;
                                        deletedSiteFeature.JobId = siteFeature.SourceSiteFeature.jobId;

                                        if (!siteFeatures.Contains(deletedSiteFeature, siteFeatureComparer))
                                        {
                                            siteFeatures.Add(deletedSiteFeature);
                                        }
                                    }

                                    CompareSiteFeatureViewModel tempSiteFeature = new CompareSiteFeatureViewModel();
                                    tempSiteFeature.Url = siteFeature.Url;
                                    tempSiteFeature.ServerRelativeUrl = siteFeature.ServerRelativeUrl;
                                    tempSiteFeature.SiteUniqueId = siteFeature.SiteUniqueId;
                                    tempSiteFeature.SiteId = siteFeature.SiteId;
                                    tempSiteFeature.SiteFeatureId = siteFeature.SiteFeatureId;
                                    tempSiteFeature.SiteFeatureName = siteFeature.SiteFeatureName;
                                    tempSiteFeature.SiteFeatureUniqueId = siteFeature.SiteFeatureUniqueId;
                                    tempSiteFeature.JobId = siteFeature.jobId;
                                    tempSiteFeature.Flag = siteFeature.Flag;
                                    tempSiteFeature.Difference = siteFeature.Difference;

                                    siteFeatures.Add(tempSiteFeature);
                                }
                            }
                        }

                        // Matching rows come from the target side only, with their Flag copied, so
                        // a matched row flagged "Different" still draws in red.
                        if (tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Matching))
                        {
                            foreach (CompareTargetSiteFeature siteFeature in siteFeaturesMatched)
                            {
                                CompareSiteFeatureViewModel tempSiteFeature = new CompareSiteFeatureViewModel();
                                tempSiteFeature.Url = siteFeature.Url;
                                tempSiteFeature.ServerRelativeUrl = siteFeature.ServerRelativeUrl;
                                tempSiteFeature.SiteUniqueId = siteFeature.SiteUniqueId;
                                tempSiteFeature.SiteId = siteFeature.SiteId;
                                tempSiteFeature.SiteFeatureId = siteFeature.SiteFeatureId;
                                tempSiteFeature.SiteFeatureName = siteFeature.SiteFeatureName;
                                tempSiteFeature.SiteFeatureUniqueId = siteFeature.SiteFeatureUniqueId;
                                tempSiteFeature.JobId = siteFeature.jobId;
                                tempSiteFeature.Flag = siteFeature.Flag;
                                tempSiteFeature.Difference = siteFeature.Difference;

                                siteFeatures.Add(tempSiteFeature);
                            }
                        }

                        // The grouping key depends on the agent type. DifferentAgent groups by
                        // ServerRelativeUrl; otherwise rows are grouped by SiteId. For example,
                        // rows with ServerRelativeUrl "/a", "/a", "/b" give two site keys under
                        // DifferentAgent.
                        List<string> sites = new List<string>();
                        foreach (CompareSiteFeatureViewModel siteFeature in siteFeatures)
                        {
                            if (tracker._agentType == AgentType.DifferentAgent)
                            {
                                sites.Add(siteFeature.ServerRelativeUrl);
                            }
                            else
                            {
                                sites.Add(siteFeature.SiteId);
                            }
                        }
                        // The HashSet drops duplicate keys so each site gets one tree row. HashSet
                        // does not promise an order, so the site row order should not be relied
                        // on.
                        HashSet<String> distinctSites = new System.Collections.Generic.HashSet<string>(sites);

                        foreach (var site in distinctSites)
                        {
                            List<Web> tempSites = new List<Web>();
                            if (tracker._agentType == AgentType.DifferentAgent)
                            {
                                // Collects the loaded webs for this site using the same key kind:
                                // ServerRelativeUrl, or SiteCollectionID compared with SiteId.
                                tempSites = (from s in tracker.compareDataModelWebs
                                             where s.ServerRelativeUrl == site
                                             select s).AsEnumerable().Select(s => s).ToList();
                            }
                            else
                            {
                                tempSites = (from s in tracker.compareDataModelWebs
                                             where s.SiteCollectionID == site
                                             select s).AsEnumerable().Select(s => s).ToList();
                            }

                            // A site row is added for every distinct key, even if no loaded web
                            // matches it; such a row stays empty.
                            TreeGridNode siteNode = null;

                            // Off the grid's thread, the row is created through the WPF
                            // application dispatcher, and that call is awaited before siteNode is
                            // used.
                            if (tracker._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    siteNode = tracker._treeGridView.Nodes.Add("");
                                }));
                            }
                            else
                            {
                                siteNode = tracker._treeGridView.Nodes.Add("");
                            }
                            foreach (Web web in tempSites)
                            {
                                // Columns follow the order of nodeInfoList. For example, with jobs
                                // [J1, J2], a web whose JobId is J2 writes its Url into column 1
                                // and leaves column 0 alone. The counter restarts for each web.
                                int columnNumber = 0;
                                foreach (SPTreeNodeInformation url in tracker.nodeInfoList)
                                {
                                    if (web.JobId == url.JobId)
                                    {
                                        string siteUrl = web.Url;
                                        siteNode.Image = tracker._imageList.Images["site"];
                                        siteNode.Cells[columnNumber].Value = siteUrl;
                                        // Feature rows are built only under a web whose
                                        // WebFeatures is non-null, yet the feature names come from
                                        // the siteFeatures list, not from WebFeatures.
                                        if (web.WebFeatures != null)
                                        {
                                            // The feature key is the name under DifferentAgent and
                                            // SiteFeatureId otherwise. The query further down must
                                            // match on the same field.
                                            List<string> featuresName = new List<string>();


                                            foreach (CompareSiteFeatureViewModel siteFeature in siteFeatures)
                                            {
                                                if (tracker._agentType == AgentType.DifferentAgent)
                                                {
                                                    if (siteFeature.ServerRelativeUrl == site)
                                                        featuresName.Add(siteFeature.SiteFeatureName);
                                                }
                                                else
                                                {
                                                    if (siteFeature.SiteId == site)
                                                        featuresName.Add(siteFeature.SiteFeatureId);
                                                }
                                            }

                                            // Distinct keys give one child row per feature,
                                            // however many jobs or branches contributed rows for
                                            // it.
                                            var webfutures = new HashSet<String>(featuresName);

                                            foreach (var feature in webfutures)
                                            {
                                                List<Core.Models.ComparisonDetails> lf = new List<Core.Models.ComparisonDetails>();
                                                // Only the first web of the site builds feature
                                                // rows, so a site with one web per job does not get
                                                // its features repeated. If that first web has null
                                                // WebFeatures or no job in nodeInfoList, the site
                                                // gets no feature rows.
                                                if (web == tempSites[0])
                                                {
                                                    // A feature row uses the same column-per-job layout
                                                    // as its site row.
                                                    int featureColumnNumber = 0;
                                                    List<CompareSiteFeatureViewModel> tempsiteFeatures = new List<CompareSiteFeatureViewModel>();
                                                    if (tracker._agentType == AgentType.DifferentAgent)
                                                    {
                                                        tempsiteFeatures = (from lists in siteFeatures
                                                                            where lists.SiteFeatureName == feature && lists.ServerRelativeUrl == site
                                                                            select lists).ToList();
                                                    }
                                                    else
                                                    {
                                                        tempsiteFeatures = (from lists in siteFeatures
                                                                            where lists.SiteFeatureId == feature && lists.SiteId == site
                                                                            select lists).ToList();
                                                    }

                                                    // Selects every view-model row for this feature
                                                    // within this site, across all jobs and branches.
                                                    if (tempsiteFeatures.Count > 0)
                                                    {
                                                        TreeGridNode siteFeaturerow = null;
                                                        if (tracker._treeGridView.InvokeRequired)
                                                        {
                                                            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                                            {
                                                                siteFeaturerow = siteNode.Nodes.Add("");
                                                            }));
                                                        }
                                                        else
                                                        {
                                                            siteFeaturerow = siteNode.Nodes.Add("");
                                                        }
                                                        // Walks the job columns in order. The feature name
                                                        // goes into the column of each row's job, and a
                                                        // later row with the same job overwrites the cell.
                                                        // For example, a source row for J1 and a target row
                                                        // for J2 fill columns 0 and 1 and add two comparison
                                                        // details.
                                                        foreach (SPTreeNodeInformation jobNode in tracker.nodeInfoList)
                                                        {
                                                            foreach (CompareSiteFeatureViewModel siteFeature in tempsiteFeatures)
                                                            {
                                                                if (siteFeature.JobId == jobNode.JobId)
                                                                {
                                                                    Core.Models.ComparisonDetails comparisonDetail = new Core.Models.ComparisonDetails();
                                                                    comparisonDetail.Type = SPTreeNodeType.SiteFeature;
                                                                    comparisonDetail.UniqueId = siteFeature.SiteFeatureUniqueId;
                                                                    comparisonDetail.JobId = siteFeature.JobId;
                                                                    // Difference is a comma-separated list, so "a,b"
                                                                    // becomes ["a", "b"]. With a null Difference the
                                                                    // details keep their differences unset.
                                                                    if (siteFeature.Difference != null)
                                                                    {
                                                                        comparisonDetail.differences = siteFeature.Difference.Split(',').ToList<string>();
                                                                    }
                                                                    

                                                                    lf.Add(comparisonDetail);

                                                                    string siteFeatureUrl = siteFeature.SiteFeatureName;
                                                                    TreeGridCell siteFeatureCell = siteFeaturerow.Cells[featureColumnNumber] as TreeGridCell;
                                                                    siteFeatureCell.Value = siteFeatureUrl;
                                                                    siteFeatureCell.ImageVisible = true;
                                                                    if (tracker._imageList != null)
                                                                    {
                                                                        siteFeaturerow.Image = tracker._imageList.Images["Feature.png"];
                                                                    }

                                                                    // A single "Different" row among the job rows is
                                                                    // enough to make the whole grid row red.
                                                                    if (siteFeature.Flag == "Different")
                                                                    {
                                                                        siteFeaturerow.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                                    }
                                                                }
                                                            }
                                                            // The icon shows only in columns that received a
                                                            // value, so an empty column marks a job without this
                                                            // feature.
                                                            TreeGridCell cell = siteFeaturerow.Cells[featureColumnNumber] as TreeGridCell;
                                                            if (cell.Value != null && cell.Value != "")
                                                            {
                                                                cell.ImageVisible = true;
                                                            }
                                                            else
                                                            {
                                                                cell.ImageVisible = false;
                                                            }
                                                            featureColumnNumber++;
                                                        }
                                                        // The details are ordered by JobId, not by column
                                                        // order, before being stored on the row's Tag.
                                                        lf = lf.OrderBy(m => m.JobId).ToList();
                                                        siteFeaturerow.Tag = lf;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    // Runs for every job column, matched or not. Because a later
                                    // web only writes its own column, a value written by an
                                    // earlier web keeps its icon visible.
                                    TreeGridCell tempSiteCell = siteNode.Cells[columnNumber] as TreeGridCell;
                                    if (tempSiteCell.Value != null && tempSiteCell.Value != "")
                                    {
                                        tempSiteCell.ImageVisible = true;
                                    }
                                    else
                                    {
                                        tempSiteCell.ImageVisible = false;
                                    }
                                    columnNumber++;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Every failure ends here. It is logged and not rethrown, so the caller's
                    // awaited Task completes normally with whatever rows were already added.
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                }
            }
        }
        #endregion
    }
}
