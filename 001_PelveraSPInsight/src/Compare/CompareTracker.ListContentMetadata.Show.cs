/*
 * Fills the change tracker's tree grid with the list item and document comparison results stored
 * in the comparison database, which it reads through SharePointContext. GetListSettings first
 * moves itself onto the grid's thread. It then turns source-only, differing, identical and
 * target-only rows into view models, but only for the change types selected in the filter. Those
 * rows are grouped by the list they belong to, as found in trackerForm.compareDataModelList. The
 * list key is web URL and title when the jobs come from different agents, and list ID otherwise.
 * Each group gets one parent node, and each distinct item under it gets one child row whose Tag
 * holds ComparisonDetails ordered by job.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;
using System.Windows.Forms;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using System.Data.Entity;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {

        internal partial class Tracker : ITracker, IDisposable
        {
            /// <summary>
            /// Rebuilds the result tree grid from the saved comparison tables. Each top-level node
            /// is one list and each child row is one list item or document. There is one cell
            /// column per job, in the order of trackerForm.nodeInfoList. Which rows appear depends on
            /// the ShowTrackChangesType values in the filter settings.
            /// </summary>
            public async Task GetListSettings()
            {
                // Any exception from the queries or from building the grid is caught and logged
                // below. The returned Task still completes normally, and any nodes added before
                // the failure stay in the grid.
                try
                {
                    if (trackerForm._treeGridView.InvokeRequired)
                    {
                        // Invoke runs this method on the grid's owning thread and hands back the
                        // Task that run started. Awaiting that Task makes this call finish only
                        // when the UI-thread run has finished.
                        await (Task)trackerForm._treeGridView.Invoke(new Func<Task>(this.GetListSettings));
                        // Returning here stops the rest of the method from also running on the
                        // calling thread.
                        return;
                    }
                    // The grid is emptied before anything is read. If no filter is selected or
                    // nothing matches, it stays empty.
                    trackerForm._treeGridView.Nodes.Clear();
                    // The comparer decides whether a source view model is already in
                    // compareDetails. A source linked to several target rows would otherwise add
                    // the same source row once per target.
                    CompareListContentMetadataComparer comparer = new CompareListContentMetadataComparer();

                    List<CompareListContentMetadataViewModel> compareDetails = new List<CompareListContentMetadataViewModel>();
                    List<CompareTargetListContentMetadata> sameListContentMetadataDetails = new List<CompareTargetListContentMetadata>();
                    List<CompareTargetListContentMetadata> diffListContentMetadataDetails = new List<CompareTargetListContentMetadata>();
                    // The context is disposed when this block ends. The two deferred queries below
                    // are enumerated inside it, by the Source and Target loops, so those loops
                    // must stay within the block.
                    using (var context = new SharePointContext(trackerForm.DBConnectionString.GetConnectionString()))
                    {

                        #region Tracker

                        // Source rows with no linked target rows, which are items found only on
                        // the source side. The query is deferred and runs when the Source loop
                        // enumerates it.
                        var noneListContentMetadataDetails = context.SourceListContentMetadatas.Where(source => source.TargetedListContentMetadatas.Count == 0).Distinct();

                        // Target rows whose linked source's uniqueId matches no uniqueId in the
                        // source table. This query is also deferred until the Target loop reads
                        // it.
                        var targetOnlyListContentMetadataDetails = context.TargetListContentMetadatas.Where(targetContentMetadata => !(context.SourceListContentMetadatas.Select(
                            sourceListContentMetadata => sourceListContentMetadata.uniqueId).Contains(targetContentMetadata.SourceListContentMetadata.uniqueId))).Distinct();

                        // ToList runs the query at once, so these rows are in memory before the
                        // filters are checked. Only rows that have a linked source row are
                        // returned.
                        diffListContentMetadataDetails = context.TargetListContentMetadatas.Where(m => m.Flag == "Different" && m.SourceListContentMetadata != null).AsEnumerable().Select(m => m).ToList();

                        // Loaded the same way as the differing rows, but for rows flagged Same.
                        sameListContentMetadataDetails = context.TargetListContentMetadatas.Where(m => m.Flag == "Same" && m.SourceListContentMetadata != null).AsEnumerable().Select(m => m).ToList();

                        compareDetails = new List<CompareListContentMetadataViewModel>();

                        // Each change type is checked independently, so any combination of filters
                        // adds the matching groups in this order: source-only, different, same,
                        // target-only.
                        if (trackerForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Source))
                        {
                            // Source-only view models get no Flag or Difference. They therefore
                            // never turn a row red and add no differences to the Tag.
                            foreach (var listContentMetadatamodel in noneListContentMetadataDetails)
                            {
                                CompareListContentMetadataViewModel source = new CompareListContentMetadataViewModel();
                                source.ListId = listContentMetadatamodel.ListId;
                                source.ListName = listContentMetadatamodel.ListName;
                                source.ListUniqueId = listContentMetadatamodel.ListUniqueId;
                                source.ListContentMetadataId = listContentMetadatamodel.ListContentMetadataId;
                                source.ListContentMetadataName = listContentMetadatamodel.ListContentMetadataName;
                                source.ListContentMetadataUniqueId = listContentMetadatamodel.ListContentMetadataUniqueId;
                                source.ParentWebUrl = listContentMetadatamodel.ParentWebUrl;
                                source.ImageUrl = listContentMetadatamodel.ImageUrl;
                                source.JobId = listContentMetadatamodel.jobId;
                                source.ContentType = listContentMetadatamodel.ContentType;
                                compareDetails.Add(source);
                            }
                        }
                        // For each differing target, both its linked source item and the target
                        // item are added. The two can then fill different job columns of the same
                        // child row.
                        if (trackerForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Differences))
                        {
                            foreach (var listContentMetadatamodel in diffListContentMetadataDetails)
                            {
                                if (listContentMetadatamodel != null)
                                {
                                    if (listContentMetadatamodel.SourceListContentMetadata != null)
                                    {
                                        CompareListContentMetadataViewModel source = new CompareListContentMetadataViewModel();
                                        source.ListId = listContentMetadatamodel.SourceListContentMetadata.ListId;
                                        source.ListName = listContentMetadatamodel.SourceListContentMetadata.ListName;
                                        source.ListUniqueId = listContentMetadatamodel.SourceListContentMetadata.ListUniqueId;
                                        source.ListContentMetadataId = listContentMetadatamodel.SourceListContentMetadata.ListContentMetadataId;
                                        source.ListContentMetadataName = listContentMetadatamodel.SourceListContentMetadata.ListContentMetadataName;
                                        source.ListContentMetadataUniqueId = listContentMetadatamodel.SourceListContentMetadata.ListContentMetadataUniqueId;
                                        source.ParentWebUrl = listContentMetadatamodel.SourceListContentMetadata.ParentWebUrl;
                                        source.ImageUrl = listContentMetadatamodel.SourceListContentMetadata.ImageUrl;
                                        source.JobId = listContentMetadatamodel.SourceListContentMetadata.jobId;
                                        source.ContentType = listContentMetadatamodel.SourceListContentMetadata.ContentType;
                                        // Skipped when an equal source view model is already
                                        // present, for example when two target jobs both differ
                                        // from the same source item.
                                        if (!compareDetails.Contains(source, comparer))
                                            compareDetails.Add(source);
                                    }
                                    // The target row is always added and carries Flag and
                                    // Difference. Those two values later decide the red text and
                                    // the differences list stored in the row's Tag.
                                    CompareListContentMetadataViewModel target = new CompareListContentMetadataViewModel();
                                    target.ListId = listContentMetadatamodel.ListId;
                                    target.ListName = listContentMetadatamodel.ListName;
                                    target.ListUniqueId = listContentMetadatamodel.ListUniqueId;
                                    target.ListContentMetadataId = listContentMetadatamodel.ListContentMetadataId;
                                    target.ListContentMetadataName = listContentMetadatamodel.ListContentMetadataName;
                                    target.ListContentMetadataUniqueId = listContentMetadatamodel.ListContentMetadataUniqueId;
                                    target.JobId = listContentMetadatamodel.jobId;
                                    target.Flag = listContentMetadatamodel.Flag;
                                    target.Difference = listContentMetadatamodel.Difference;
                                    target.ParentWebUrl = listContentMetadatamodel.ParentWebUrl;
                                    target.ImageUrl = listContentMetadatamodel.ImageUrl;
                                    target.ContentType = listContentMetadatamodel.ContentType;
                                    compareDetails.Add(target);
                                }
                            }
                        }
                        // Handled exactly like the Differences branch, so unchanged items also
                        // show the source and target side by side.
                        if (trackerForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Same))
                        {
                            foreach (var listContentMetadatamodel in sameListContentMetadataDetails)
                            {
                                if (listContentMetadatamodel != null)
                                {
                                    if (listContentMetadatamodel.SourceListContentMetadata != null)
                                    {
                                        CompareListContentMetadataViewModel source = new CompareListContentMetadataViewModel();
                                        source.ListId = listContentMetadatamodel.SourceListContentMetadata.ListId;
                                        source.ListName = listContentMetadatamodel.SourceListContentMetadata.ListName;
                                        source.ListUniqueId = listContentMetadatamodel.SourceListContentMetadata.ListUniqueId;
                                        source.ListContentMetadataId = listContentMetadatamodel.SourceListContentMetadata.ListContentMetadataId;
                                        source.ListContentMetadataName = listContentMetadatamodel.SourceListContentMetadata.ListContentMetadataName;
                                        source.ListContentMetadataUniqueId = listContentMetadatamodel.SourceListContentMetadata.ListContentMetadataUniqueId;
                                        source.ParentWebUrl = listContentMetadatamodel.SourceListContentMetadata.ParentWebUrl;
                                        source.ImageUrl = listContentMetadatamodel.SourceListContentMetadata.ImageUrl;
                                        source.JobId = listContentMetadatamodel.SourceListContentMetadata.jobId;
                                        source.ContentType = listContentMetadatamodel.SourceListContentMetadata.ContentType;
                                        // Same duplicate check as for differing rows, and it also
                                        // covers a source already added by the Differences branch.
                                        if (!compareDetails.Contains(source, comparer))
                                            compareDetails.Add(source);
                                    }
                                    CompareListContentMetadataViewModel target = new CompareListContentMetadataViewModel();
                                    target.ListId = listContentMetadatamodel.ListId;
                                    target.ListName = listContentMetadatamodel.ListName;
                                    target.ListUniqueId = listContentMetadatamodel.ListUniqueId;
                                    target.ListContentMetadataId = listContentMetadatamodel.ListContentMetadataId;
                                    target.ListContentMetadataName = listContentMetadatamodel.ListContentMetadataName;
                                    target.ListContentMetadataUniqueId = listContentMetadatamodel.ListContentMetadataUniqueId;
                                    target.JobId = listContentMetadatamodel.jobId;
                                    target.Flag = listContentMetadatamodel.Flag;
                                    target.Difference = listContentMetadatamodel.Difference;
                                    target.ParentWebUrl = listContentMetadatamodel.ParentWebUrl;
                                    target.ImageUrl = listContentMetadatamodel.ImageUrl;
                                    target.ContentType = listContentMetadatamodel.ContentType;
                                    compareDetails.Add(target);
                                }
                            }
                        }
                        // Target-only rows have no source counterpart, so only the target view
                        // model is added.
                        if (trackerForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Target))
                        {
                            foreach (var listContentMetadatamodel in targetOnlyListContentMetadataDetails)
                            {
                                CompareListContentMetadataViewModel target = new CompareListContentMetadataViewModel();
                                target.ListId = listContentMetadatamodel.ListId;
                                target.ListName = listContentMetadatamodel.ListName;
                                target.ListUniqueId = listContentMetadatamodel.ListUniqueId;
                                target.ListContentMetadataId = listContentMetadatamodel.ListContentMetadataId;
                                target.ListContentMetadataName = listContentMetadatamodel.ListContentMetadataName;
                                target.ListContentMetadataUniqueId = listContentMetadatamodel.ListContentMetadataUniqueId;
                                target.JobId = listContentMetadatamodel.jobId;
                                target.Flag = listContentMetadatamodel.Flag;
                                target.Difference = listContentMetadatamodel.Difference;
                                target.ParentWebUrl = listContentMetadatamodel.ParentWebUrl;
                                target.ImageUrl = listContentMetadatamodel.ImageUrl;
                                target.ContentType = listContentMetadatamodel.ContentType;
                                compareDetails.Add(target);
                            }
                        }


                        #endregion

                        // Collects one identity per list that has at least one row to show. The
                        // lists come from trackerForm.compareDataModelList, which holds the list metadata
                        // of every job.
                        List<ListProperty> lists = new List<ListProperty>();

                        // A row whose list is not in compareDataModelList yields no ListProperty
                        // here, so it gets no parent node and is never shown.
                        foreach (var listContentMetadatamodel in compareDetails)
                        {
                            // For different agents, the ListProperty holds only Title and Url.
                            // Otherwise it holds only Id. The key checks below read only the
                            // fields that were filled for the current agent type.
                            var targetURLCollection = trackerForm._agentType == AgentType.DifferentAgent ? trackerForm.compareDataModelList.Where(listobj => listobj.ParentWebUrl == listContentMetadatamodel.ParentWebUrl && listobj.Title == listContentMetadatamodel.ListName).Select(lst => new ListProperty { Title = lst.Title, Url = lst.ParentWebUrl }).ToList() :
                                 trackerForm.compareDataModelList.Where(listobj => listobj.ID == listContentMetadatamodel.ListId).Select(lst => new ListProperty { Id = lst.ID }).ToList();

                            foreach (var lstproperty in targetURLCollection)
                            {
                                // This deduplicates by the same key the grouping below uses. For a
                                // different-agent compare with Scope 3 the key is the title alone,
                                // so lists with the same title under different webs are merged
                                // into one node. With any other scope the key is the URL and title.
                                var resultcount = trackerForm._agentType == AgentType.DifferentAgent ? (trackerForm._settings[0].Scope == 3 ? (lists.Where(ls => ls.Title == lstproperty.Title).Count()) : (lists.Where(ls => ls.Url == lstproperty.Url && ls.Title == lstproperty.Title).Count()))
                                                                                                     : (lists.Where(ls => ls.Id == lstproperty.Id).Count());
                                // Only the first ListProperty for a given key is kept, so every
                                // visible list yields exactly one entry in lists.
                                if (resultcount <= 0)
                                {
                                    lists.Add(lstproperty);
                                }
                            }
                        }
                        // Each element of this set becomes one top-level node. Node order follows
                        // the set's enumeration and is not sorted by name.
                        HashSet<ListProperty> listURLCollection = new HashSet<ListProperty>(lists);
                        foreach (ListProperty listproperty in listURLCollection)
                        {
                            List<List> listsdata = new List<List>();
                            // Collects every job's copy of the list under the same key used for
                            // deduplication. With two jobs that both hold the list, listsdata has
                            // two entries that share one parent node.
                            listsdata = trackerForm._agentType == AgentType.DifferentAgent ? (trackerForm._settings[0].Scope == 3 ? (trackerForm.compareDataModelList.Where(ls => ls.Title == listproperty.Title).AsEnumerable()).ToList()
                                : (trackerForm.compareDataModelList.Where(ls => ls.ParentWebUrl == listproperty.Url && ls.Title == listproperty.Title).AsEnumerable()).ToList()) :
                                                                         (trackerForm.compareDataModelList.Where(ls => ls.ID == listproperty.Id).AsEnumerable()).ToList();
                            TreeGridNode ListNode = null;
                            // When called off the grid's thread, the node is added through the WPF
                            // dispatcher and the awaited operation assigns ListNode before it is
                            // used.
                            if (trackerForm._treeGridView.InvokeRequired)
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() => ListNode = trackerForm._treeGridView.Nodes.Add("")));
                            else
                                ListNode = trackerForm._treeGridView.Nodes.Add("");

                            // Each job's copy of the list fills its own column on the shared
                            // parent node.
                            foreach (var list in listsdata)
                            {
                                // co restarts at zero for every list and counts the jobs in
                                // nodeInfoList, so it equals the job's column position. With jobs
                                // [5, 9] and a list from job 9, the label goes into column 1.
                                int co = 0;
                                foreach (var jobNode in trackerForm.nodeInfoList)
                                {
                                    if (list.JobId == jobNode.JobId)
                                    {
                                        // Builds the parent cell label. With ParentWebUrl
                                        // "/sites/hr", RootFolder "Docs" and Title "Documents",
                                        // scope 3 gives "Docs [Documents]" and other scopes give
                                        // "/sites/hr/Docs [Documents]". A root web ("/") gives
                                        // "Docs[Documents]" without a space.
                                        string RootSite = "";

                                        if (trackerForm._settings[0].Scope == 3)
                                        {
                                            if (list.ParentWebUrl == "/")
                                                RootSite = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            else
                                                RootSite = string.Format("{0} [{1}]", list.RootFolder, list.Title);
                                        }
                                        else
                                        {
                                            if (list.ParentWebUrl == "/")
                                                RootSite = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            else
                                                RootSite = string.Format(("{0}/{1} [{2}]"), list.ParentWebUrl, list.RootFolder, list.Title);

                                        }
                                        // The icon key is the file name of ImageUrl with any query
                                        // string removed, so "a/b/icon.png?v=2" becomes
                                        // "icon.png". The node image is shared by the whole row,
                                        // so the last job processed decides it.
                                        ListNode.Image = trackerForm._imageList.Images[Path.GetFileName(list.ImageUrl).Split('?').First()];
                                        // The tooltip is the site URL joined to the root folder of
                                        // the first list in compareDataModelList that has this
                                        // list's ID.
                                        var targetUrl = trackerForm.compareDataModelList.Where(m => m.ID == list.ID).Select(m => new UrlInfo<string>(m.SiteUrl + "/" + m.RootFolder)).FirstOrDefault();
                                        DataGridViewCell clm = ListNode.Cells[co];
                                        clm.Value = RootSite;
                                        clm.ToolTipText = targetUrl.Url;
                                        // Child rows are built only when this list object has
                                        // ListItemMetaDatas loaded.
                                        if (list.ListItemMetaDatas != null)
                                        {
                                            // Gathers the item key of every shown row that belongs
                                            // to this list. The key is the item name for different
                                            // agents and the item ID otherwise, which mirrors how
                                            // lists are matched.
                                            List<string> listobjs = new List<string>();
                                            foreach (var listobj in compareDetails)
                                            {
                                                if (trackerForm._agentType == AgentType.DifferentAgent)
                                                {
                                                    if (trackerForm._settings[0].Scope == 3)
                                                    {
                                                        if (listobj.ListName == list.Title)
                                                        {
                                                            listobjs.Add(listobj.ListContentMetadataName);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (listobj.ParentWebUrl == list.ParentWebUrl && listobj.ListName == list.Title)
                                                        {
                                                            listobjs.Add(listobj.ListContentMetadataName);
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    if (listobj.ListId == list.ID)
                                                    {
                                                        listobjs.Add(listobj.ListContentMetadataId);
                                                    }
                                                }
                                            }
                                            // Duplicate keys collapse here, so an item present in
                                            // several jobs produces a single child row with one
                                            // cell per job.
                                            HashSet<string> listobjUrlCollection = new HashSet<string>(listobjs);
                                            foreach (string listUserCustomAction in listobjUrlCollection)
                                            {
                                                List<ComparisonDetails> sourceDetails = new List<ComparisonDetails>();
                                                // Children are built only during the pass for the
                                                // first list of the group. compareDetails already
                                                // holds the rows of every job, so doing this once
                                                // per list would add each child row again.
                                                if (list == listsdata[0])
                                                {
                                                    // col walks nodeInfoList in step with the child
                                                    // row's cells, so each job's item text lands in that
                                                    // job's column.
                                                    int col = 0;
                                                    List<CompareListContentMetadataViewModel> listContentMetadataDetails = new List<CompareListContentMetadataViewModel>();
                                                    if (trackerForm._agentType == AgentType.DifferentAgent)
                                                    {
                                                        if (trackerForm._settings[0].Scope == 3)
                                                        {
                                                            // Scope 3 matches by item name and list title only,
                                                            // in line with the title-only grouping of lists.
                                                            listContentMetadataDetails = compareDetails.Where(m => m.ListContentMetadataName == listUserCustomAction && m.ListName == list.Title).ToList();
                                                        }
                                                        else
                                                        {
                                                            listContentMetadataDetails = compareDetails.Where(m => m.ListContentMetadataName == listUserCustomAction && m.ParentWebUrl == list.ParentWebUrl && m.ListName == list.Title).ToList();
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Same-agent rows are matched by item ID and list
                                                        // ID.
                                                        listContentMetadataDetails = compareDetails.Where(m => m.ListContentMetadataId == listUserCustomAction && m.ListId == list.ID).ToList();
                                                    }
                                                    // When no row matches, no child node is created for
                                                    // this key.
                                                    if (listContentMetadataDetails.Count > 0)
                                                    {
                                                        TreeGridNode listContentMetadatarow = null;
                                                        if (trackerForm._treeGridView.InvokeRequired)
                                                            await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() => listContentMetadatarow = ListNode.Nodes.Add("")));
                                                        else
                                                            listContentMetadatarow = ListNode.Nodes.Add("");
                                                        // Every job column is visited even if it has no row,
                                                        // so cells for jobs missing the item stay empty and
                                                        // their image is hidden below.
                                                        foreach (var node in trackerForm.nodeInfoList)
                                                        {
                                                            foreach (var row in listContentMetadataDetails)
                                                            {
                                                                if (row.JobId == node.JobId)
                                                                {
                                                                    // One ComparisonDetails is recorded per job that has
                                                                    // the item. Together they make up the Tag consumers
                                                                    // read for this row.
                                                                    ComparisonDetails tempDetails = new ComparisonDetails();
                                                                    tempDetails.Type = SPTreeNodeType.SPTreeNodeType_ListContentMetadata;
                                                                    tempDetails.UniqueId = row.ListContentMetadataUniqueId;
                                                                    tempDetails.ParentUniqueId = row.ListUniqueId;
                                                                    tempDetails.JobId = row.JobId;
                                                                    // Difference holds comma-separated field names, so
                                                                    // "Title,Modified" becomes ["Title", "Modified"].
                                                                    // Source rows have no Difference and their list
                                                                    // stays unset.
                                                                    if (row.Difference != null) { tempDetails.differences = (row.Difference.Split(',')).ToList(); }
                                                                    sourceDetails.Add(tempDetails);

                                                                    string DisplayText = row.ListContentMetadataName;
                                                                    TreeGridCell Cell = listContentMetadatarow.Cells[col] as TreeGridCell;
                                                                    // The generic item icon is set first and then
                                                                    // replaced by the first matching rule below. Because
                                                                    // the image belongs to the row, the last job with a
                                                                    // row decides the final icon.
                                                                    listContentMetadatarow.Image = trackerForm._imageList.Images["items.gif"];
                                                                    Cell.Value = DisplayText;

                                                                    // A Folder content type takes priority over any name
                                                                    // rule. The extension rules are substring tests run
                                                                    // in order, so "a.pdf.txt" gets the PDF icon, ".doc"
                                                                    // also catches ".docx", and ".xls" catches ".xlsx"
                                                                    // with the same icon.
                                                                    if (row.ContentType == "Folder")
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["folder.gif"];
                                                                    }

                                                                    else if (DisplayText.ToLower().Contains(".pdf"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["icpdf.png"];
                                                                    }
                                                                    else if (DisplayText.ToLower().Contains(".txt"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["ictxt.gif"];
                                                                    }
                                                                    else if (DisplayText.ToLower().Contains(".html") || DisplayText.ToLower().Contains(".aspx"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["ichtm.gif"];
                                                                    }
                                                                    else if (DisplayText.ToLower().Contains(".xlsx") || DisplayText.ToLower().Contains(".xls"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["icxlsx.png"];
                                                                    }
                                                                    else if (DisplayText.ToLower().Contains(".png"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["icpng.gif"];
                                                                    }
                                                                    else if (DisplayText.ToLower().Contains(".eml"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["iceml.gif"];
                                                                    }
                                                                    else if (DisplayText.ToLower().Contains(".zip"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["iczip.gif"];
                                                                    }
                                                                    else if (DisplayText.ToLower().Contains(".doc"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["icdoc.png"];
                                                                    }
                                                                    else if (DisplayText.ToLower().Contains(".css"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["iccss.gif"];
                                                                    }
                                                                    else if (DisplayText.ToLower().Contains(".xml"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["icxml.gif"];
                                                                    }
                                                                    else if (DisplayText.ToLower().Contains(".xsl"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["icxsl.gif"];
                                                                    }
                                                                    else if (DisplayText.ToLower().Contains(".jpg"))
                                                                    {
                                                                        listContentMetadatarow.Image = trackerForm._imageList.Images["icjpg.gif"];
                                                                    }

                                                                    // The red colour applies to the whole row and is
                                                                    // never reset. One differing job therefore colours
                                                                    // every cell, and only target rows carry a Flag.
                                                                    if (row.Flag == "Different")
                                                                    {
                                                                        listContentMetadatarow.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                                    }
                                                                }
                                                            }
                                                            // The cell icon is shown only for job columns that
                                                            // received item text.
                                                            TreeGridCell contentCell = listContentMetadatarow.Cells[col] as TreeGridCell;
                                                            if (contentCell.Value != null && contentCell.Value != "")
                                                            {
                                                                contentCell.ImageVisible = true;
                                                            }
                                                            else
                                                            {
                                                                contentCell.ImageVisible = false;
                                                            }
                                                            // Moves to the next job's column, keeping col
                                                            // aligned with nodeInfoList.
                                                            col = col + 1;
                                                        }
                                                        // The Tag list is ordered by JobId, which matches
                                                        // column order only when nodeInfoList is also in
                                                        // JobId order.
                                                        sourceDetails = sourceDetails.OrderBy(m => m.JobId).ToList();
                                                        listContentMetadatarow.Tag = sourceDetails;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    // This runs for every job on each list's pass, not only for
                                    // the matching job. Columns of jobs that lack the list keep no
                                    // label and their icon stays hidden.
                                    TreeGridCell listContentMetadataCell = ListNode.Cells[co] as TreeGridCell;
                                    if (listContentMetadataCell.Value != null && listContentMetadataCell.Value != "")
                                    {
                                        listContentMetadataCell.ImageVisible = true;
                                    }
                                    else
                                    {
                                        listContentMetadataCell.ImageVisible = false;
                                    }
                                    // Advances to the next job's column for the current list.
                                    co = co + 1;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Failures are logged under these two labels, and the method does not rethrow.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeTrackerForm", "ShowData(ListForms)", ex);
                }
            }
        }

    }
}
