using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>
        /// Sorts the loaded objects of each job into that job's tree node: its site collections,
        /// then its webs, then its lists, each ordered by address. The job nodes stay the only
        /// entries of nodeInfoList, in column order, since the trackers index them by position.
        /// </summary>
        private void SortTreeObjects()
        {
            foreach (SPTreeNodeInformation jobNode in nodeInfoList)
            {
                int jobId = jobNode.JobId;
                var items = new List<SPTreeNodeItem>();
                items.AddRange(SiteCollectionCollection.Where(m => m.JobId == jobId).OrderBy(m => m.ServerRelativeURL)
                    .Select(m => new SPTreeNodeItem { ID = m.Id.ToString(), Title = m.ServerRelativeURL, JobId = jobId }));
                items.AddRange(compareDataModelWebs.Where(m => m.JobId == jobId).OrderBy(m => m.ServerRelativeUrl)
                    .Select(m => new SPTreeNodeItem { ID = m.ID, Title = m.ServerRelativeUrl, JobId = jobId }));
                items.AddRange(compareDataModelList.Where(m => m.JobId == jobId).OrderBy(m => m.ParentWebUrl).ThenBy(m => m.Title)
                    .Select(m => new SPTreeNodeItem { ID = m.ID, Title = m.ParentWebUrl + " / " + m.Title, JobId = jobId }));
                jobNode.Items = items;
            }
        }

        /// <summary>
        /// The feature definitions known to the primary job and to the jobs that captured the two
        /// compared site collections, skipping the first startIndex, optionally only those whose
        /// name contains nameFilter.
        /// </summary>
        private List<FeatureDefinition> GetSiteTreeNodeData(int primaryJobId, string sourceSiteId, string targetSiteId, int startIndex, string nameFilter)
        {
            List<int> jobIds = SiteCollectionCollection.Where(m => m.Id.ToString() == sourceSiteId || m.Id.ToString() == targetSiteId)
                .Select(m => m.JobId).ToList();
            jobIds.Add(primaryJobId);
            using (SharePointContext context = new SharePointContext(DBConnectionString.GetConnectionString()))
            {
                IQueryable<FeatureDefinition> features = context.FeatureDefinitions.AsNoTracking().Where(m => jobIds.Contains(m.JobId));
                if (!string.IsNullOrEmpty(nameFilter))
                    features = features.Where(m => m.DisplayName.Contains(nameFilter));
                return features.OrderBy(m => m.JobId).ThenBy(m => m.DisplayName).Skip(startIndex).ToList();
            }
        }

        /// <summary>
        /// The category node of the given kind from the list (a job node, JobId set, never counts),
        /// or a new one for that kind; a new node is not added to the list, whose entries are the
        /// job nodes in column order.
        /// </summary>
        private static SPTreeNodeInformation injectUserInformation(List<SPTreeNodeInformation> nodeInformationList, SPTreeNodeType nodeType)
        {
            SPTreeNodeInformation information = nodeInformationList.Find(p => p.SPTreeNodeType == nodeType && p.JobId == 0);
            return information ?? new SPTreeNodeInformation(nodeType.ToString(), null, nodeType, false, null);
        }

        /// <summary>
        /// Reads the objects of one tree category for every compared job (only the primary job when
        /// primaryOnly is set), keyed by job id, and keeps them as the category's items.
        /// </summary>
        private Dictionary<int, List<SPTreeNodeItem>> GetExtraListTreeNodeData(SPTreeNodeInformation nodeInformation, bool primaryOnly, SPTreeNodeType nodeType, int primaryJobId)
        {
            var result = new Dictionary<int, List<SPTreeNodeItem>>();
            List<int> jobIds = primaryOnly ? new List<int> { primaryJobId } : _settings.Select(m => m.UniqueId).ToList();
            using (SharePointContext context = new SharePointContext(DBConnectionString.GetConnectionString()))
            {
                foreach (int jobId in jobIds)
                {
                    List<SPTreeNodeItem> items;
                    switch (nodeType)
                    {
                        case SPTreeNodeType.SiteCollections:
                            items = context.SiteCollections.AsNoTracking().Where(m => m.JobId == jobId).ToList()
                                .Select(m => new SPTreeNodeItem { ID = m.Id.ToString(), Title = m.ServerRelativeURL, JobId = jobId }).ToList();
                            break;
                        case SPTreeNodeType.SiteCollectionContentTypes:
                            items = context.Webs.AsNoTracking().Where(m => m.JobId == jobId)
                                .SelectMany(w => w.WebContentTypes.Select(c => new { w.ServerRelativeUrl, c.Name })).ToList()
                                .Select(m => new SPTreeNodeItem { ID = m.ServerRelativeUrl + " / " + m.Name, Title = m.ServerRelativeUrl + " / " + m.Name, JobId = jobId }).ToList();
                            break;
                        case SPTreeNodeType.ListView:
                            items = context.ListViews.AsNoTracking().Where(m => m.JobId == jobId).ToList()
                                .Select(m => new SPTreeNodeItem { ID = m.ServerRelativeUrl, Title = m.ServerRelativeUrl, JobId = jobId }).ToList();
                            break;
                        case SPTreeNodeType.ListsAndLibraries:
                            items = context.Lists.AsNoTracking().Where(m => m.JobId == jobId).ToList()
                                .Select(m => new SPTreeNodeItem { ID = m.ID, Title = m.ParentWebUrl + " / " + m.Title, JobId = jobId }).ToList();
                            break;
                        default:
                            items = context.Webs.AsNoTracking().Where(m => m.JobId == jobId).ToList()
                                .Select(m => new SPTreeNodeItem { ID = m.ID, Title = m.ServerRelativeUrl, JobId = jobId }).ToList();
                            break;
                    }
                    result[jobId] = items;
                }
            }
            nodeInformation.Items = result.SelectMany(m => m.Value).ToList();
            return result;
        }

        /// <summary>
        /// Shows the objects of every job in the tree grid: one row per object title, one cell per
        /// job column, an empty shaded cell where that job lacks the object.
        /// </summary>
        private void loadTreeNodeItemToTreeView(Dictionary<int, List<SPTreeNodeItem>> treeNodeItems)
        {
            if (_treeGridView.InvokeRequired)
            {
                _treeGridView.Invoke(new Action(() => loadTreeNodeItemToTreeView(treeNodeItems)));
                return;
            }
            _treeGridView.Nodes.Clear();
            int columns = Math.Min(_settings.Count, _treeGridView.Columns.Count);
            List<string> titles = treeNodeItems.SelectMany(m => m.Value).Select(m => m.Title ?? string.Empty).Distinct().OrderBy(m => m).ToList();
            foreach (string title in titles)
            {
                TreeGridNode node = _treeGridView.Nodes.Add();
                for (int i = 0; i < columns; i++)
                {
                    List<SPTreeNodeItem> items;
                    bool present = treeNodeItems.TryGetValue(_settings[i].UniqueId, out items) && items.Any(m => (m.Title ?? string.Empty) == title);
                    node.Cells[i].Value = present ? title : string.Empty;
                    if (!present)
                        node.Cells[i].Style.BackColor = Color.MistyRose;
                }
            }
        }

        /// <summary>Reloads and marks the site content type values of every job against the given primary job.</summary>
        private async Task loadSiteContentTypePropertyValues(int primaryJobId)
        {
            using (SiteContentTypeValues tracker = new SiteContentTypeValues(this) { PrimaryJobId = primaryJobId })
            {
                await tracker.Load();
                await tracker.TrackChanges();
            }
        }

        /// <summary>Reloads and marks the list view values of every job against the given primary job.</summary>
        private async Task loadListViewPropertyValues(int primaryJobId)
        {
            using (ListViewValues tracker = new ListViewValues(this) { PrimaryJobId = primaryJobId })
            {
                await tracker.Load();
                await tracker.TrackChanges();
            }
        }

        internal class SiteContentTypeValues : InventoryTracker<SiteContentType>
        {
            public SiteContentTypeValues(CompareTracker trackerBase) : base(trackerBase, "Site Content Types") { }

            protected override IQueryable<InventoryRow<SiteContentType>> Rows(SharePointContext context, int jobId)
            {
                return context.Webs.Where(m => m.JobId == jobId)
                    .SelectMany(w => w.WebContentTypes.Select(m => new InventoryRow<SiteContentType> { Key = w.ServerRelativeUrl + " / " + m.Name, Row = m }));
            }
        }

        internal class ListViewValues : InventoryTracker<ListView>
        {
            public ListViewValues(CompareTracker trackerBase) : base(trackerBase, "List Views") { }

            protected override IQueryable<InventoryRow<ListView>> Rows(SharePointContext context, int jobId)
            {
                return context.ListViews.Where(m => m.JobId == jobId).Select(m => new InventoryRow<ListView> { Key = m.ServerRelativeUrl, Row = m });
            }
        }
    }
}
