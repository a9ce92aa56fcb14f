/*
 * Rebuilds a two-level comparison grid from stored results: parent rows are lists and child rows
 * are list content types, with one column per job in the owner tracker's nodeInfoList. Content
 * types are read through a SharePointContext, sorted into source-only, different, same and
 * target-only sets, and flattened into one list of view models for the change kinds the user
 * chose. These view models are matched against the owner's compareDataModelList, by list title and
 * parent web URL when the agent type is DifferentAgent and by list ID otherwise. All the state it
 * uses belongs to the owning CompareTracker: the grid, the image list, the first settings entry's
 * Scope, the agent type and the job list.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class ListContentTypeResultTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Rebuilds the content-type grid from the saved comparison results. It keeps only the
            /// change kinds in _trackChangesType and adds one parent row per list and one child row
            /// per content type, with one column per entry of nodeInfoList. The method is async void, so
            /// nothing can await it. Any failure is caught and logged below so it cannot escape to
            /// the caller's context.
            /// </summary>
            private async void ShowListContentTypeData()
            {
                try
                {
                    // Grid controls must be changed on the thread that created them. When called
                    // from another thread, the whole method is queued on the grid's thread and
                    // this call returns at once, so the rest of the body runs there.
                    if (this.ownerTracker._treeGridView.InvokeRequired)
                    {
                        this.ownerTracker._treeGridView.BeginInvoke(new Action(this.ShowListContentTypeData));
                        return;
                    }
                    // Clearing first makes each call a full rebuild; without it, rows from an
                    // earlier filter or run would stay above the new ones.
                    this.ownerTracker._treeGridView.Nodes.Clear();
                    // Decides when two source-side view models count as the same entry. It is used
                    // only in the Contains checks below, so a source content type shared by
                    // several target rows is added once.
                    CompareListContentTypeComparer comparer = new CompareListContentTypeComparer();
                    // The queries below are deferred, and the source-only and target-only sets are
                    // only enumerated inside the foreach loops. They must therefore be used before
                    // this block disposes the context.
                    using (SharePointContext context = new SharePointContext(this.ownerTracker.DBConnectionString.GetConnectionString()))
                    {
                        List<CompareTargetListContentType> differentContentTypes = new List<CompareTargetListContentType>();
                        List<CompareTargetListContentType> sameContentTypes = new List<CompareTargetListContentType>();
                        // Source content types that no target record points back to are treated as
                        // existing only on the source side. Distinct drops repeated rows from the
                        // query.
                        IEnumerable<CompareSourceListContentType> sourceOnlyContentTypes = (from source in context.SourceListContentTypes
                        where source.TargetedListContentTypes.Count == 0
                        select source).Distinct();
                        // Target rows whose linked source content type's uniqueId is not among the
                        // source content types' uniqueIds are treated as target-only.
                        IEnumerable<CompareTargetListContentType> targetOnlyContentTypes = (from targetListContentType in context.TargetListContentTypes
                        where !(from sourceListContentType in context.SourceListContentTypes
                        select sourceListContentType.uniqueId).Contains(targetListContentType.SourceListContentType.uniqueId)
                        select targetListContentType).Distinct();
                        // The Flag column is matched against the exact strings "Different" and
                        // "Same". Rows without a linked source are excluded, because the loops
                        // below also build a view model from the source side.
                        IEnumerable<CompareTargetListContentType> differentQuery = (from m in context.TargetListContentTypes
                        where m.Flag == "Different" && m.SourceListContentType != null
                        select m).AsEnumerable<CompareTargetListContentType>();
                        IEnumerable<CompareTargetListContentType> sameQuery = (from m in context.TargetListContentTypes
                        where m.Flag == "Same" && m.SourceListContentType != null
                        select m).AsEnumerable<CompareTargetListContentType>();
                        // ToList runs the query now, while the context is open, and gives the
                        // loops below a fixed snapshot.
                        differentContentTypes = (from m in differentQuery select m).ToList<CompareTargetListContentType>();
                        sameContentTypes = (from m in sameQuery select m).ToList<CompareTargetListContentType>();
                        // Collects every row to show, from all selected change kinds, as one flat
                        // list. The grouping into lists and jobs below works only on this list.
                        List<CompareListContentTypeViewModel> listContentTypes = new List<CompareListContentTypeViewModel>();
                        // Each of the four blocks runs only when its change kind is in the user's
                        // track-changes selection, so an empty selection leaves listContentTypes
                        // empty and the grid gets no rows.
                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.SourceOnly))
                        {
                            foreach (CompareSourceListContentType sourceContentType in sourceOnlyContentTypes)
                            {
                                // Source-only entries get no Flag or Difference. Their rows are
                                // therefore never coloured red, and their ComparisonDetails have
                                // no differences list.
                                CompareListContentTypeViewModel viewModel = new CompareListContentTypeViewModel();
                                viewModel.ListId = sourceContentType.ListId;
                                viewModel.ListName = sourceContentType.ListName;
                                viewModel.ListUniqueId = sourceContentType.ListUniqueId;
                                viewModel.ListContentTypeId = sourceContentType.ListContentTypeId;
                                viewModel.ListContentTypeName = sourceContentType.ListContentTypeName;
                                viewModel.ListContentTypeUniqueId = sourceContentType.ListContentTypeUniqueId;
                                viewModel.ParentWebUrl = sourceContentType.ParentWebUrl;
                                viewModel.ImageUrl = sourceContentType.ImageUrl;
                                viewModel.JobId = sourceContentType.jobId;
                                listContentTypes.Add(viewModel);
                            }
                        }
                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Different))
                        {
                            foreach (CompareTargetListContentType targetContentType in differentContentTypes)
                            {
                                if (targetContentType != null)
                                {
                                    if (targetContentType.SourceListContentType != null)
                                    {
                                        // A "Different" pair produces two view models: one for the
                                        // source content type and one for the target. The job IDs
                                        // of the two sides then put them in separate columns of
                                        // the same row.
                                        CompareListContentTypeViewModel sourceViewModel = new CompareListContentTypeViewModel();
                                        sourceViewModel.ListId = targetContentType.SourceListContentType.ListId;
                                        sourceViewModel.ListName = targetContentType.SourceListContentType.ListName;
                                        sourceViewModel.ListUniqueId = targetContentType.SourceListContentType.ListUniqueId;
                                        sourceViewModel.ListContentTypeId = targetContentType.SourceListContentType.ListContentTypeId;
                                        sourceViewModel.ListContentTypeName = targetContentType.SourceListContentType.ListContentTypeName;
                                        sourceViewModel.ListContentTypeUniqueId = targetContentType.SourceListContentType.ListContentTypeUniqueId;
                                        sourceViewModel.ParentWebUrl = targetContentType.SourceListContentType.ParentWebUrl;
                                        sourceViewModel.ImageUrl = targetContentType.SourceListContentType.ImageUrl;
                                        sourceViewModel.JobId = targetContentType.SourceListContentType.jobId;
                                        // Without this check, a source content type linked to two
                                        // target rows would be added twice. It would then appear
                                        // twice in the detail data attached to its row.
                                        if (!listContentTypes.Contains(sourceViewModel, comparer))
                                        {
                                            listContentTypes.Add(sourceViewModel);
                                        }
                                    }
                                    // The target side is always added. It carries Flag and
                                    // Difference, which later decide the red colouring and the
                                    // differences list.
                                    CompareListContentTypeViewModel targetViewModel = new CompareListContentTypeViewModel();
                                    targetViewModel.ListId = targetContentType.ListId;
                                    targetViewModel.ListName = targetContentType.ListName;
                                    targetViewModel.ListUniqueId = targetContentType.ListUniqueId;
                                    targetViewModel.ListContentTypeId = targetContentType.ListContentTypeId;
                                    targetViewModel.ListContentTypeName = targetContentType.ListContentTypeName;
                                    targetViewModel.ListContentTypeUniqueId = targetContentType.ListContentTypeUniqueId;
                                    targetViewModel.JobId = targetContentType.jobId;
                                    targetViewModel.Flag = targetContentType.Flag;
                                    targetViewModel.Difference = targetContentType.Difference;
                                    targetViewModel.ParentWebUrl = targetContentType.ParentWebUrl;
                                    targetViewModel.ImageUrl = targetContentType.ImageUrl;
                                    listContentTypes.Add(targetViewModel);
                                }
                            }
                        }
                        // Same pairing as the "Different" block. The target side carries the
                        // "Same" flag, so these rows keep the default colour.
                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Same))
                        {
                            foreach (CompareTargetListContentType targetContentType in sameContentTypes)
                            {
                                if (targetContentType != null)
                                {
                                    if (targetContentType.SourceListContentType != null)
                                    {
                                        CompareListContentTypeViewModel sourceViewModel = new CompareListContentTypeViewModel();
                                        sourceViewModel.ListId = targetContentType.SourceListContentType.ListId;
                                        sourceViewModel.ListName = targetContentType.SourceListContentType.ListName;
                                        sourceViewModel.ListUniqueId = targetContentType.SourceListContentType.ListUniqueId;
                                        sourceViewModel.ListContentTypeId = targetContentType.SourceListContentType.ListContentTypeId;
                                        sourceViewModel.ListContentTypeName = targetContentType.SourceListContentType.ListContentTypeName;
                                        sourceViewModel.ListContentTypeUniqueId = targetContentType.SourceListContentType.ListContentTypeUniqueId;
                                        sourceViewModel.ParentWebUrl = targetContentType.SourceListContentType.ParentWebUrl;
                                        sourceViewModel.ImageUrl = targetContentType.SourceListContentType.ImageUrl;
                                        sourceViewModel.JobId = targetContentType.SourceListContentType.jobId;
                                        if (!listContentTypes.Contains(sourceViewModel, comparer))
                                        {
                                            listContentTypes.Add(sourceViewModel);
                                        }
                                    }
                                    CompareListContentTypeViewModel targetViewModel = new CompareListContentTypeViewModel();
                                    targetViewModel.ListId = targetContentType.ListId;
                                    targetViewModel.ListName = targetContentType.ListName;
                                    targetViewModel.ListUniqueId = targetContentType.ListUniqueId;
                                    targetViewModel.ListContentTypeId = targetContentType.ListContentTypeId;
                                    targetViewModel.ListContentTypeName = targetContentType.ListContentTypeName;
                                    targetViewModel.ListContentTypeUniqueId = targetContentType.ListContentTypeUniqueId;
                                    targetViewModel.JobId = targetContentType.jobId;
                                    targetViewModel.Flag = targetContentType.Flag;
                                    targetViewModel.Difference = targetContentType.Difference;
                                    targetViewModel.ParentWebUrl = targetContentType.ParentWebUrl;
                                    targetViewModel.ImageUrl = targetContentType.ImageUrl;
                                    listContentTypes.Add(targetViewModel);
                                }
                            }
                        }
                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.TargetOnly))
                        {
                            foreach (CompareTargetListContentType targetContentType in targetOnlyContentTypes)
                            {
                                // Target-only entries have no source partner. Only the target-side
                                // view model is added, with its own Flag and Difference.
                                CompareListContentTypeViewModel viewModel = new CompareListContentTypeViewModel();
                                viewModel.ListId = targetContentType.ListId;
                                viewModel.ListName = targetContentType.ListName;
                                viewModel.ListUniqueId = targetContentType.ListUniqueId;
                                viewModel.ListContentTypeId = targetContentType.ListContentTypeId;
                                viewModel.ListContentTypeName = targetContentType.ListContentTypeName;
                                viewModel.ListContentTypeUniqueId = targetContentType.ListContentTypeUniqueId;
                                viewModel.JobId = targetContentType.jobId;
                                viewModel.Flag = targetContentType.Flag;
                                viewModel.Difference = targetContentType.Difference;
                                viewModel.ParentWebUrl = targetContentType.ParentWebUrl;
                                viewModel.ImageUrl = targetContentType.ImageUrl;
                                listContentTypes.Add(viewModel);
                            }
                        }
                        // Builds the set of list keys that have at least one content type to show.
                        // Each key becomes one parent row in the grid.
                        List<ListProperty> listProperties = new List<ListProperty>();
                        foreach (CompareListContentTypeViewModel listContentTypemodel in listContentTypes)
                        {
                            List<ListProperty> matchedLists = null;
                            // With different agents, lists are matched by title and parent web
                            // URL. Otherwise the stored list ID is used. The same choice of key is
                            // repeated in every later matching step, so changing it in one place
                            // and not the others would leave parent rows without children.
                            if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                            {
                                matchedLists = this.ownerTracker.compareDataModelList.Where(lst => lst.Title == listContentTypemodel.ListName && lst.ParentWebUrl == listContentTypemodel.ParentWebUrl).Select(lst => new ListProperty { Title = lst.Title, Url = lst.ParentWebUrl }).ToList<ListProperty>();
                            }
                            else
                            {
                                matchedLists = this.ownerTracker.compareDataModelList.Where(lst => lst.ID == listContentTypemodel.ListId).Select(lst => new ListProperty { Id = lst.ID }).ToList<ListProperty>();
                            }
                            // The same list can match several view models, one per content type.
                            // This check adds each key once. For example, three content types of
                            // "Documents" under the same parent web URL produce a single
                            // ListProperty.
                            foreach (ListProperty lstproperty in matchedLists)
                            {
                                bool exists = false;
                                if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                                {
                                    // Both Scope branches compare the same two fields, title and
                                    // URL, so the result does not depend on Scope here.
                                    if (this.ownerTracker._settings[0].Scope == 3)
                                    {
                                        exists = listProperties.Where(p => p.Title == lstproperty.Title && p.Url == lstproperty.Url).Count<ListProperty>() > 0;
                                    }
                                    else
                                    {
                                        exists = listProperties.Where(p => p.Url == lstproperty.Url && p.Title == lstproperty.Title).Count<ListProperty>() > 0;
                                    }
                                }
                                else
                                {
                                    exists = listProperties.Where(p => p.Id == lstproperty.Id).Count<ListProperty>() > 0;
                                }
                                if (!exists)
                                {
                                    listProperties.Add(lstproperty);
                                }
                            }
                        }
                        // listProperties is already free of repeats by the checks above. Any
                        // further removal of repeats by the HashSet depends on how ListProperty
                        // defines equality.
                        HashSet<ListProperty> distinctListProperties = new HashSet<ListProperty>(listProperties);
                        foreach (ListProperty listproperty in distinctListProperties)
                        {
                            // Gathers every compared list with this key, typically one per job.
                            // All of them share one parent row, with each filling its own job's
                            // column.
                            List<List> lists = new List<List>();
                            if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                            {
                                if (this.ownerTracker._settings[0].Scope == 3)
                                {
                                    lists = this.ownerTracker.compareDataModelList.Where(l => l.Title == listproperty.Title && l.ParentWebUrl == listproperty.Url).AsEnumerable<List>().ToList<List>();
                                }
                                else
                                {
                                    lists = this.ownerTracker.compareDataModelList.Where(l => l.ParentWebUrl == listproperty.Url && l.Title == listproperty.Title).AsEnumerable<List>().ToList<List>();
                                }
                            }
                            else
                            {
                                lists = this.ownerTracker.compareDataModelList.Where(l => l.ID == listproperty.Id).AsEnumerable<List>().ToList<List>();
                            }
                            TreeGridNode listNode = null;
                            // The parent row must exist before the loops below write to it. Off
                            // the grid's thread, it is added through the WPF application
                            // dispatcher, and the call is awaited so listNode is set before use.
                            if (this.ownerTracker._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                                {
                                    listNode = this.ownerTracker._treeGridView.Nodes.Add("");
                                }), new object[0]);
                            }
                            else
                            {
                                listNode = this.ownerTracker._treeGridView.Nodes.Add("");
                            }
                            // Columns follow the order of nodeInfoList. Each list in the group
                            // fills only the column of the job it belongs to, and the other
                            // columns stay empty.
                            foreach (List list in lists)
                            {
                                // Columns follow the order of nodeInfoList. columnIndex advances for every
                                // job, so a list only fills the column of the job it belongs to,
                                // and the other columns stay empty.
                                int columnIndex = 0;
                                foreach (SPTreeNodeInformation nodeInformation in this.ownerTracker.nodeInfoList)
                                {
                                    // Only the column whose job matches the list's JobId is
                                    // filled. For the other columns, only the image visibility
                                    // below is updated.
                                    if (list.JobId == nodeInformation.JobId)
                                    {
                                        string listTitle = "";
                                        // Builds the title shown in the parent cell. With
                                        // ParentWebUrl "/sites/a", RootFolder "Docs" and Title
                                        // "Documents", Scope 3 gives "Docs [Documents]" and other
                                        // scopes give "/sites/a/Docs [Documents]". A parent web
                                        // URL of "/" gives "Docs[Documents]", with no space, in
                                        // either case.
                                        if (this.ownerTracker._settings[0].Scope == 3)
                                        {
                                            if (list.ParentWebUrl == "/")
                                            {
                                                listTitle = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            }
                                            else
                                            {
                                                listTitle = string.Format("{0} [{1}]", list.RootFolder, list.Title);
                                            }
                                        }
                                        else if (list.ParentWebUrl == "/")
                                        {
                                            listTitle = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                        }
                                        else
                                        {
                                            listTitle = string.Format("{0}/{1} [{2}]", list.ParentWebUrl, list.RootFolder, list.Title);
                                        }
                                        // The image key is the file name of ImageUrl without its
                                        // query string, so "icons/doc.png?v=2" looks up "doc.png".
                                        // The row image is set once per filled job, so the last
                                        // matching list's image is the one kept.
                                        listNode.Image = this.ownerTracker._imageList.Images[Path.GetFileName(list.ImageUrl).Split('?').First<string>()];
                                        // The list was itself taken from compareDataModelList, so
                                        // this ID lookup finds at least that entry. The tooltip
                                        // becomes the site URL, a slash and the root folder.
                                        var listUrl = this.ownerTracker.compareDataModelList.Where(m => m.ID == list.ID).Select(m => new { Url = string.Concat(m.SiteUrl, "/", m.RootFolder) }).FirstOrDefault();
                                        DataGridViewCell listCell = listNode.Cells[columnIndex];
                                        listCell.Value = listTitle;
                                        listCell.ToolTipText = listUrl.Url;
                                        // Only content-type keys that belong to this list are
                                        // gathered. With different agents they are matched by list
                                        // name and parent web URL and keyed by content type name;
                                        // otherwise they are matched by list ID and keyed by
                                        // content type ID.
                                        if (list.ListContentTypes != null)
                                        {
                                            List<string> contentTypeKeys = new List<string>();
                                            foreach (CompareListContentTypeViewModel listContentTypeItem in listContentTypes)
                                            {
                                                if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                                                {
                                                    if (this.ownerTracker._settings[0].Scope == 3)
                                                    {
                                                        if (listContentTypeItem.ListName == list.Title && listContentTypeItem.ParentWebUrl == list.ParentWebUrl)
                                                        {
                                                            contentTypeKeys.Add(listContentTypeItem.ListContentTypeName);
                                                        }
                                                    }
                                                    else if (listContentTypeItem.ParentWebUrl == list.ParentWebUrl && listContentTypeItem.ListName == list.Title)
                                                    {
                                                        contentTypeKeys.Add(listContentTypeItem.ListContentTypeName);
                                                    }
                                                }
                                                else if (listContentTypeItem.ListId == list.ID)
                                                {
                                                    contentTypeKeys.Add(listContentTypeItem.ListContentTypeId);
                                                }
                                            }
                                            // A content type present in several jobs appears once
                                            // per job in listContentTypes. The set keeps one key
                                            // per content type, so each one produces one child
                                            // row.
                                            HashSet<string> distinctContentTypeKeys = new HashSet<string>(contentTypeKeys);
                                            foreach (string listContentType in distinctContentTypeKeys)
                                            {
                                                List<ComparisonDetails> comparisonDetails = new List<ComparisonDetails>();
                                                // Only the first list in the group builds child
                                                // rows. matchedContentTypes already spans all jobs,
                                                // so that pass fills every job column of each child
                                                // row, and later lists would otherwise add duplicate
                                                // rows.
                                                if (list != lists[0])
                                                {
                                                    continue;
                                                }
                                                // Column counter for the child row. It advances once
                                                // per job in nodeInfoList, the same way columnIndex
                                                // does for the parent row, so the columns line up.
                                                int jobIndex = 0;
                                                List<CompareListContentTypeViewModel> matchedContentTypes = new List<CompareListContentTypeViewModel>();
                                                // Collects this content type's view models across
                                                // all jobs, using the same key rule as above. With
                                                // two jobs where both sides exist, this returns one
                                                // model per job.
                                                if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                                                {
                                                    if (this.ownerTracker._settings[0].Scope == 3)
                                                    {
                                                        matchedContentTypes = listContentTypes.Where(c => c.ListContentTypeName == listContentType && c.ListName == list.Title && c.ParentWebUrl == list.ParentWebUrl).ToList<CompareListContentTypeViewModel>();
                                                    }
                                                    else
                                                    {
                                                        matchedContentTypes = listContentTypes.Where(c => c.ListContentTypeName == listContentType && c.ParentWebUrl == list.ParentWebUrl && c.ListName == list.Title).ToList<CompareListContentTypeViewModel>();
                                                    }
                                                }
                                                else
                                                {
                                                    matchedContentTypes = listContentTypes.Where(c => c.ListContentTypeId == listContentType && c.ListId == list.ID).ToList<CompareListContentTypeViewModel>();
                                                }
                                                // Keys with no matching model are skipped, so no
                                                // empty child row is created for them.
                                                if (matchedContentTypes.Count <= 0)
                                                {
                                                    continue;
                                                }
                                                TreeGridNode listContentTyperow = null;
                                                // The child row is added through the same dispatcher
                                                // path as the parent row, and awaited, so
                                                // listContentTyperow is set before its cells are
                                                // written.
                                                if (this.ownerTracker._treeGridView.InvokeRequired)
                                                {
                                                    await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                                                    {
                                                        listContentTyperow = listNode.Nodes.Add("");
                                                    }), new object[0]);
                                                }
                                                else
                                                {
                                                    listContentTyperow = listNode.Nodes.Add("");
                                                }
                                                foreach (SPTreeNodeInformation jobNode in this.ownerTracker.nodeInfoList)
                                                {
                                                    // Puts each matched model in the column of its job.
                                                    // If two models share a job, the later one
                                                    // overwrites the cell text, but both are added to
                                                    // comparisonDetails.
                                                    foreach (CompareListContentTypeViewModel contentTypeModel in matchedContentTypes)
                                                    {
                                                        if (contentTypeModel.JobId == jobNode.JobId)
                                                        {
                                                            ComparisonDetails details = new ComparisonDetails();
                                                            details.Type = SPTreeNodeType.ListContentType;
                                                            details.UniqueId = contentTypeModel.ListContentTypeUniqueId;
                                                            details.JobId = contentTypeModel.JobId;
                                                            // Difference holds a comma-separated list, so
                                                            // "Title,Description" becomes
                                                            // ["Title","Description"]. Without a Difference
                                                            // value, differences is left unset.
                                                            if (contentTypeModel.Difference != null)
                                                            {
                                                                details.differences = contentTypeModel.Difference.Split(',').ToList<string>();
                                                            }
                                                            comparisonDetails.Add(details);
                                                            string contentTypeName = contentTypeModel.ListContentTypeName;
                                                            DataGridViewCell contentTypeCell = listContentTyperow.Cells[jobIndex];
                                                            listContentTyperow.Image = this.ownerTracker._imageList.Images["ContentType"];
                                                            contentTypeCell.Value = contentTypeName;
                                                            // If any one job's model is flagged "Different", the
                                                            // whole child row gets red text, including the
                                                            // columns of jobs where it matched.
                                                            if (contentTypeModel.Flag == "Different")
                                                            {
                                                                listContentTyperow.DefaultCellStyle.ForeColor = Color.Red;
                                                            }
                                                        }
                                                    }
                                                    // The row's image shows only in columns that hold a
                                                    // value. Jobs where this content type is missing
                                                    // show a blank cell with no icon.
                                                    TreeGridCell contentTypeGridCell = listContentTyperow.Cells[jobIndex] as TreeGridCell;
                                                    if (contentTypeGridCell.Value != null && contentTypeGridCell.Value != "")
                                                    {
                                                        contentTypeGridCell.ImageVisible = true;
                                                    }
                                                    else
                                                    {
                                                        contentTypeGridCell.ImageVisible = false;
                                                    }
                                                    jobIndex++;
                                                }
                                                // Orders the details by JobId so the row's Tag lists
                                                // the jobs in a stable order, whatever the order of
                                                // nodeInfoList.
                                                comparisonDetails = comparisonDetails.OrderBy(m => m.JobId).ToList<ComparisonDetails>();
                                                // The Tag holds the per-job details for this row:
                                                // type, unique ID, job and differences.
                                                listContentTyperow.Tag = comparisonDetails;
                                            }
                                        }
                                    }
                                    // Runs for every job column on every list in the group. A
                                    // column filled by an earlier list in the group keeps its icon
                                    // visible when a later list passes over it.
                                    TreeGridCell listGridCell = listNode.Cells[columnIndex] as TreeGridCell;
                                    if (listGridCell.Value != null && listGridCell.Value != "")
                                    {
                                        listGridCell.ImageVisible = true;
                                    }
                                    else
                                    {
                                        listGridCell.ImageVisible = false;
                                    }
                                    // Advances once per job in nodeInfoList, so column positions are the
                                    // same for every list in the group.
                                    columnIndex++;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in building or filling the grid ends the rebuild here and is
                    // logged under the form name and this method's label. Rows already added stay
                    // in the grid.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareForm", "ShowData(ListContentType)", ex);
                }
            }
        }
    }
}
