/*
 * Builds the list-form comparison tree in the compare form's tree grid from comparison results
 * stored in the database. ShowData first moves itself onto the grid's UI thread. It then reads
 * deleted, added, different and same list forms through a SharePointContext and turns the kinds
 * enabled in the tree list view's track-changes filter into one flat list of
 * CompareListFormViewModel entries. Those entries are grouped under parent lists from
 * compareDataModelList, matched by title and parent web URL across different agents or by list ID
 * under the same agent. Each group becomes a top-level row with one column per nodeInfoList entry,
 * each distinct form becomes a child row whose Tag holds ComparisonDetails, and any exception is
 * logged rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Pelvera.SPInsight.Core.Compare.DataModels;
using System.Data.Entity;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.Windows.Application.Logging;
using System.Windows;
using System.Windows.Forms.Integration;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Models;
using System.IO;
namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class ListFormTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Because the method is async void, callers cannot await it and get control back at
            /// its first incomplete await. Every exception raised inside the try block is written
            /// to the error log.
            /// </summary>
            public async void ShowData(CompareTracker liveCompareForm, AgentType agentType)
            {
                try
                {
                    // When called off the grid's thread, the same call is posted to that thread
                    // with BeginInvoke and this call returns at once. The rest of the method
                    // therefore runs on the thread that owns the grid, and the caller does not
                    // wait for the tree to be rebuilt.
                    if (_liveCompareForm._treeGridView.InvokeRequired)
                    {
                        _liveCompareForm._treeGridView.BeginInvoke(new Action(() => ShowData(liveCompareForm, agentType)));
                        return;
                    }
                    // Clearing first means each call rebuilds the whole tree, so rows from an
                    // earlier call with other filter settings are not kept.
                    _liveCompareForm._treeGridView.Nodes.Clear();
                    // One comparer instance serves both the Difference and Same passes, so both
                    // decide by the same rule whether a source entry is already present.
                    CompareListFormComparer CompareListFormComparer = new CompareListFormComparer();
                    // The context is disposed when this block ends. The deleted and added queries
                    // below are deferred and only run when their loops enumerate them inside the
                    // block, so moving those loops outside it would query a disposed context.
                    using (var context = new Pelvera.SPInsight.Core.Models.DataModels.SharePointContext(_liveCompareForm.DBConnectionString.GetConnectionString()))
                    {
                        List<CompareTargetListForm> differentTargetlistForms = new List<CompareTargetListForm>();
                        List<CompareTargetListForm> sameTargetListForms = new List<CompareTargetListForm>();
                        // A source form counts as deleted when no target form refers to it, that
                        // is, when its TargetedListForms collection is empty.
                        var deletedTargetlistForms = context.SourceListForms.Where(
                            source => (source.TargetedListForms.Count == 0)).Distinct();

                        // A target form counts as added when its source's uniqueId does not appear
                        // among the source forms' uniqueIds. The query stays deferred and runs in
                        // the Added loop.
                        var addedTargetlistForms = context.TargetListForms.Where(
                                     targetListForm => (
                                         !context.SourceListForms.Select(
                                         sourceListForm => sourceListForm.uniqueId).Contains(
                                         targetListForm.SourceListForm.uniqueId))).Distinct();

                        // Only forms flagged exactly "Different" that still have a source are
                        // taken. The string comparison means any other flag text falls into
                        // neither this pass nor the Same pass.
                        var differentTargetLstForms = from m in context.TargetListForms
                                                      where m.Flag == "Different" && m.SourceListForm != null
                                                      select m;
                        // AsEnumerable followed by ToList runs the query now and keeps the
                        // entities in memory, so their SourceListForm navigation can be read in
                        // the loop below.
                        differentTargetlistForms = differentTargetLstForms.AsEnumerable().Select(m => m).ToList();

                        var sameTargetLstForms = from m in context.TargetListForms
                                                 where m.Flag == "Same" && m.SourceListForm != null
                                                 select m;
                        sameTargetListForms = sameTargetLstForms.AsEnumerable().Select(m => m).ToList();
                        // Flat list of entries from every enabled kind, filled in the order
                        // deleted, difference, same, added. The grouping and child-row steps below
                        // read only from this list.
                        List<CompareListFormViewModel> comparelistformmodel = new List<CompareListFormViewModel>();

                        // _trackChangesType holds the kinds the user chose. Each block runs only
                        // when its kind is present, so an empty set gives an empty tree.
                        if (_liveCompareForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Deleted))
                        {
                            foreach (var deletedTargetlistForm in deletedTargetlistForms)
                            {
                                // Deleted entries copy only the source form's identity and
                                // location. Flag and Difference stay unset, so their rows are
                                // never coloured red below.
                                CompareListFormViewModel itemm = new CompareListFormViewModel();
                                itemm.ListId = deletedTargetlistForm.ListId;
                                itemm.ListName = deletedTargetlistForm.ListName;
                                itemm.ListUniqueId = deletedTargetlistForm.ListUniqueId;
                                itemm.ListFormId = deletedTargetlistForm.ListFormId;
                                itemm.ListFormUrl = deletedTargetlistForm.ListFormUrl;
                                itemm.ListFormUniqueId = deletedTargetlistForm.ListFormUniqueId;
                                itemm.ParentWebUrl = deletedTargetlistForm.ParentWebUrl;
                                itemm.ImageUrl = deletedTargetlistForm.ImageUrl;
                                itemm.JobId = deletedTargetlistForm.jobId;
                                comparelistformmodel.Add(itemm);
                            }
                        }
                        // Each different form yields up to two entries: its source form, added
                        // once under the comparer rule, and the target form with its Flag and
                        // Difference. Both sides thus land in the same child row under their own
                        // job columns.
                        if (_liveCompareForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Difference))
                        {
                            foreach (var differenceTargetListForm in differentTargetlistForms)
                            {
                                if (differenceTargetListForm != null)
                                {
                                    if (differenceTargetListForm.SourceListForm != null)
                                    {
                                        CompareListFormViewModel itemm = new CompareListFormViewModel();
                                        itemm.ListId = differenceTargetListForm.SourceListForm.ListId;
                                        itemm.ListName = differenceTargetListForm.SourceListForm.ListName;
                                        itemm.ListUniqueId = differenceTargetListForm.SourceListForm.ListUniqueId;
                                        itemm.ListFormId = differenceTargetListForm.SourceListForm.ListFormId;
                                        itemm.ListFormUrl = differenceTargetListForm.SourceListForm.ListFormUrl;
                                        itemm.ListFormUniqueId = differenceTargetListForm.SourceListForm.ListFormUniqueId;
                                        itemm.ParentWebUrl = differenceTargetListForm.SourceListForm.ParentWebUrl;
                                        itemm.ImageUrl = differenceTargetListForm.SourceListForm.ImageUrl;
                                        itemm.JobId = differenceTargetListForm.SourceListForm.jobId;
                                        // Several target forms can point at the same source form.
                                        // For example, two targets in different jobs that share
                                        // one source give one source entry and two target entries.
                                        if (!comparelistformmodel.Contains(itemm, CompareListFormComparer))
                                        {
                                            comparelistformmodel.Add(itemm);
                                        }
                                    }
                                    // The target entry is added without a duplicate check. It
                                    // carries the Flag and the comma-separated Difference text
                                    // that the row colouring and ComparisonDetails use later.
                                    CompareListFormViewModel itemm1 = new CompareListFormViewModel();
                                    itemm1.ListId = differenceTargetListForm.ListId;
                                    itemm1.ListName = differenceTargetListForm.ListName;
                                    itemm1.ListUniqueId = differenceTargetListForm.ListUniqueId;
                                    itemm1.ListFormId = differenceTargetListForm.ListFormId;
                                    itemm1.ListFormUrl = differenceTargetListForm.ListFormUrl;
                                    itemm1.ListFormUniqueId = differenceTargetListForm.ListFormUniqueId;
                                    itemm1.JobId = differenceTargetListForm.jobId;
                                    itemm1.Flag = differenceTargetListForm.Flag;
                                    itemm1.Difference = differenceTargetListForm.Difference;
                                    itemm1.ParentWebUrl = differenceTargetListForm.ParentWebUrl;
                                    itemm1.ImageUrl = differenceTargetListForm.ImageUrl;
                                    comparelistformmodel.Add(itemm1);
                                }

                            }
                        }
                        // This pass mirrors the Difference pass. Its target entries carry the flag
                        // "Same", so their rows keep the default colour.
                        if (_liveCompareForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Same))
                        {
                            foreach (var sameTargetListForm in sameTargetListForms)
                            {
                                if (sameTargetListForm != null)
                                {
                                    if (sameTargetListForm.SourceListForm != null)
                                    {
                                        CompareListFormViewModel itemm = new CompareListFormViewModel();
                                        itemm.ListId = sameTargetListForm.SourceListForm.ListId;
                                        itemm.ListName = sameTargetListForm.SourceListForm.ListName;
                                        itemm.ListUniqueId = sameTargetListForm.SourceListForm.ListUniqueId;
                                        itemm.ListFormId = sameTargetListForm.SourceListForm.ListFormId;
                                        itemm.ListFormUrl = sameTargetListForm.SourceListForm.ListFormUrl;
                                        itemm.ListFormUniqueId = sameTargetListForm.SourceListForm.ListFormUniqueId;
                                        itemm.ParentWebUrl = sameTargetListForm.SourceListForm.ParentWebUrl;
                                        itemm.ImageUrl = sameTargetListForm.SourceListForm.ImageUrl;
                                        itemm.JobId = sameTargetListForm.SourceListForm.jobId;
                                        if (!comparelistformmodel.Contains(itemm, CompareListFormComparer))
                                        {
                                            comparelistformmodel.Add(itemm);
                                        }
                                    }
                                    CompareListFormViewModel itemm1 = new CompareListFormViewModel();
                                    itemm1.ListId = sameTargetListForm.ListId;
                                    itemm1.ListName = sameTargetListForm.ListName;
                                    itemm1.ListUniqueId = sameTargetListForm.ListUniqueId;
                                    itemm1.ListFormId = sameTargetListForm.ListFormId;
                                    itemm1.ListFormUrl = sameTargetListForm.ListFormUrl;
                                    itemm1.ListFormUniqueId = sameTargetListForm.ListFormUniqueId;
                                    itemm1.JobId = sameTargetListForm.jobId;
                                    itemm1.Flag = sameTargetListForm.Flag;
                                    itemm1.Difference = sameTargetListForm.Difference;
                                    itemm1.ParentWebUrl = sameTargetListForm.ParentWebUrl;
                                    itemm1.ImageUrl = sameTargetListForm.ImageUrl;
                                    comparelistformmodel.Add(itemm1);
                                }

                            }
                        }
                        // Added entries come only from target forms, with their own Flag and
                        // Difference, and have no source side in the row.
                        if (_liveCompareForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Added))
                        {
                            foreach (var addedTargetListForm in addedTargetlistForms)
                            {
                                CompareListFormViewModel itemm = new CompareListFormViewModel();
                                itemm.ListId = addedTargetListForm.ListId;
                                itemm.ListName = addedTargetListForm.ListName;
                                itemm.ListUniqueId = addedTargetListForm.ListUniqueId;
                                itemm.ListFormId = addedTargetListForm.ListFormId;
                                itemm.ListFormUrl = addedTargetListForm.ListFormUrl;
                                itemm.ListFormUniqueId = addedTargetListForm.ListFormUniqueId;
                                itemm.JobId = addedTargetListForm.jobId;
                                itemm.Flag = addedTargetListForm.Flag;
                                itemm.Difference = addedTargetListForm.Difference;
                                itemm.ParentWebUrl = addedTargetListForm.ParentWebUrl;
                                itemm.ImageUrl = addedTargetListForm.ImageUrl;
                                comparelistformmodel.Add(itemm);
                            }
                        }

                        // uniqueLists collects one key per parent list. Each key becomes one
                        // top-level row.
                        List<ListProperty> uniqueLists = new List<ListProperty>();
                        foreach (var listformmodel in comparelistformmodel)
                        {
                            List<ListProperty> listKeys;
                            // List IDs cannot be matched across different agents, so lists are
                            // matched by title and parent web URL instead. Under the same agent
                            // the list ID is used.
                            if (_liveCompareForm._agentType == AgentType.DifferentAgent)
                            {
                                // Entries are matched to lists by name and parent web URL. A form
                                // whose list is not in compareDataModelList yields no key and gets
                                // no row.
                                listKeys = _liveCompareForm.compareDataModelList.Where(lst => lst.Title == listformmodel.ListName && lst.ParentWebUrl == listformmodel.ParentWebUrl)
                                    .Select(lst => new ListProperty() { Title = lst.Title, Url = lst.ParentWebUrl }).ToList();
                            }
                            else
                            {
                                // Under the same agent only Id is set in the key, and Title and
                                // Url stay empty.
                                listKeys = _liveCompareForm.compareDataModelList.Where(lst => lst.ID == listformmodel.ListId)
                                    .Select(lst => new ListProperty() { Id = lst.ID }).ToList();
                            }

                            foreach (var lstproperty in listKeys)
                            {
                                // isListed tests the key against the keys already collected, using
                                // the agent and scope rule, so that each list gets a single parent
                                // row.
                                bool isListed = false;
                                if (_liveCompareForm._agentType == AgentType.DifferentAgent)
                                {
                                    // With Scope 3 the key is the title alone, so lists with the
                                    // same title under different parent webs share one row; for
                                    // example, "Tasks" under "/a" and under "/b" give a single
                                    // key. Otherwise both title and URL must match.
                                    if (_liveCompareForm._settings[0].Scope == 3)
                                        isListed = uniqueLists.Where(m => m.Title == lstproperty.Title).Count() > 0;
                                    else
                                        isListed = uniqueLists.Where(m => m.Title == lstproperty.Title && m.Url == lstproperty.Url).Count() > 0;
                                }
                                else
                                {
                                    // Under the same agent two entries belong to the same row only
                                    // when their list IDs are equal.
                                    isListed = uniqueLists.Where(m => m.Id == lstproperty.Id).Count() > 0;
                                }
                                if (!isListed)
                                    uniqueLists.Add(lstproperty);
                            }
                        }

                        // The de-duplication above is already done by the key fields. The HashSet
                        // only removes entries that ListProperty equality also treats as equal.
                        var finalLists = new HashSet<ListProperty>(uniqueLists);
                        foreach (ListProperty listproperty in finalLists)
                        {
                            // Every list in compareDataModelList that matches the key, for example
                            // the same list seen in a source job and a target job. Each of these
                            // lists fills its own column of the same row.
                            List<Pelvera.SPInsight.Core.Models.DataModels.List> uniqueListFormslist = new List<Pelvera.SPInsight.Core.Models.DataModels.List>();
                            if (_liveCompareForm._agentType == AgentType.DifferentAgent)
                            {
                                if (_liveCompareForm._settings[0].Scope == 3)
                                    uniqueListFormslist = _liveCompareForm.compareDataModelList.Where(m => m.Title == listproperty.Title).AsEnumerable().ToList();
                                else
                                    uniqueListFormslist = _liveCompareForm.compareDataModelList.Where(m => m.Title == listproperty.Title && m.ParentWebUrl == listproperty.Url).AsEnumerable().ToList();
                            }
                            else
                            {
                                uniqueListFormslist = _liveCompareForm.compareDataModelList.Where(m => m.ID == listproperty.Id).AsEnumerable().ToList();
                            }

                            // Off the grid's thread, the node is added through the WPF dispatcher
                            // and the operation is awaited. This guarantees gridNode is set before
                            // the loop below writes into it.
                            TreeGridNode gridNode = null;
                            if (_liveCompareForm._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    gridNode = _liveCompareForm._treeGridView.Nodes.Add("");
                                }));
                            }
                            else
                            {
                                gridNode = _liveCompareForm._treeGridView.Nodes.Add("");
                            }

                            // Every list of the group writes into the same gridNode, each into the
                            // column of its own job.
                            foreach (var list in uniqueListFormslist)
                            {
                                // index1 is the column position. It restarts for each list, so a
                                // column index always equals the job's position in nodeInfoList.
                                int index1 = 0;
                                // nodeInfoList defines the columns. A list only writes into the
                                // column whose JobId equals its own, while the image flag of every
                                // column is updated as the loop passes.
                                foreach (SPTreeNodeInformation spTreeNodeInformation in _liveCompareForm.nodeInfoList)
                                {
                                    if (list.JobId == spTreeNodeInformation.JobId)
                                    {
                                        string espsURL = string.Empty;
                                        // Display text is the root folder and title, with the
                                        // parent web URL prefixed outside Scope 3. Root webs ("/")
                                        // omit the prefix and the space. For example, ParentWebUrl
                                        // "/sites/hr", RootFolder "Lists/Tasks" and Title "Tasks"
                                        // give "/sites/hr/Lists/Tasks [Tasks]", or "Lists/Tasks
                                        // [Tasks]" under Scope 3.
                                        if (_liveCompareForm._settings[0].Scope == 3)
                                        {
                                            if (list.ParentWebUrl == "/")
                                                espsURL = String.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            else
                                                espsURL = String.Format("{0} [{1}]", list.RootFolder, list.Title);
                                        }
                                        else
                                        {
                                            if (list.ParentWebUrl == "/")
                                                espsURL = String.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            else
                                                espsURL = String.Format("{0}/{1} [{2}]", list.ParentWebUrl, list.RootFolder, list.Title);
                                        }

                                        // The image key is the file name of ImageUrl with any
                                        // query string cut off. For example,
                                        // "/_layouts/images/itgen.png?rev=1" gives the key
                                        // "itgen.png", which must exist in _imageList for an icon
                                        // to appear.
                                        gridNode.Image = _liveCompareForm._imageList.Images[Path.GetFileName(list.ImageUrl).Split('?').First()];

                                        // The tooltip joins the site URL, a slash and the root
                                        // folder of the first list with the same ID and job.
                                        var sitetitleurl = _liveCompareForm.compareDataModelList.Where(m => m.ID == list.ID && m.JobId == list.JobId).Select(m => new { Url = m.SiteUrl + "/" + m.RootFolder }).FirstOrDefault();
                                        DataGridViewCell cell = gridNode.Cells[index1];
                                        cell.Value = espsURL;
                                        cell.ToolTipText = sitetitleurl.Url;

                                        // Child rows are built only for lists whose ListForms
                                        // collection is present. Their content comes from
                                        // comparelistformmodel, not from that collection.
                                        if (list.ListForms != null)
                                        {
                                            // litsIDs gathers this list's form keys: the form URL
                                            // across different agents, or the form ID under the
                                            // same agent. The matching mirrors the rule that
                                            // grouped the list.
                                            List<string> litsIDs = new List<string>();
                                            foreach (var listFormModel in comparelistformmodel)
                                            {
                                                if (_liveCompareForm._agentType == AgentType.DifferentAgent)
                                                {
                                                    if (_liveCompareForm._settings[0].Scope == 3)
                                                    {
                                                        if (listFormModel.ListName == list.Title)
                                                            litsIDs.Add((listFormModel.ListFormUrl));
                                                    }
                                                    else
                                                    {
                                                        if (listFormModel.ParentWebUrl == list.ParentWebUrl && listFormModel.ListName == list.Title)
                                                            litsIDs.Add((listFormModel.ListFormUrl));
                                                    }
                                                }
                                                else
                                                {
                                                    if (listFormModel.ListId == list.ID)
                                                        litsIDs.Add((listFormModel.ListFormId));
                                                }
                                            }
                                            // One key per form remains. For example, a form seen
                                            // as both a source entry and a target entry yields a
                                            // single key and so a single child row.
                                            var listids = new HashSet<string>(litsIDs);
                                            foreach (string uniqueid in listids)
                                            {
                                                List<ComparisonDetails> listcomparedetails = new List<ComparisonDetails>();
                                                // Child rows are built only while handling the
                                                // group's first list. The column loop below writes
                                                // the entries of every job into that row, so
                                                // handling the later lists would only repeat them.
                                                if (list == uniqueListFormslist[0])
                                                {
                                                    // index is the child row's column position in
                                                    // nodeInfoList order, aligned with the parent's
                                                    // index1 columns.
                                                    int index = 0;
                                                    List<CompareListFormViewModel> listitems = new List<CompareListFormViewModel>();

                                                    // The forms for the row are chosen with the same
                                                    // title, URL or ID rule that grouped the list above,
                                                    // and the form key of this row. This keeps the
                                                    // children in line with their parent node.
                                                    if (_liveCompareForm._agentType == AgentType.DifferentAgent)
                                                    {
                                                        if (_liveCompareForm._settings[0].Scope == 3)
                                                            listitems = comparelistformmodel.Where(m => m.ListName == list.Title && m.ListFormUrl == uniqueid).ToList();
                                                        else
                                                            listitems = comparelistformmodel.Where(m => m.ListName == list.Title &&
                                                            m.ParentWebUrl == list.ParentWebUrl && m.ListFormUrl == uniqueid).ToList();
                                                    }
                                                    else
                                                    {
                                                        listitems = comparelistformmodel.Where(m => m.ListId == list.ID && m.ListFormId == uniqueid).ToList();
                                                    }

                                                    // When no entry matches the key, no child row is
                                                    // added for it.
                                                    if (listitems.Count > 0)
                                                    {
                                                        TreeGridNode listFormsline = null;
                                                        // Uses the same dispatcher step as the parent row,
                                                        // so listFormsline is set before its cells are
                                                        // filled.
                                                        if (_liveCompareForm._treeGridView.InvokeRequired)
                                                        {
                                                            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                                            {
                                                                listFormsline = gridNode.Nodes.Add("");
                                                            }));
                                                        }
                                                        else
                                                        {
                                                            listFormsline = gridNode.Nodes.Add("");
                                                        }

                                                        // For each job column, every entry of that job
                                                        // writes its URL into the column. If two entries
                                                        // share a job, the later text replaces the earlier
                                                        // one, but both add ComparisonDetails.
                                                        foreach (SPTreeNodeInformation spTreeNodeInformation1 in _liveCompareForm.nodeInfoList)
                                                        {
                                                            foreach (var listform in listitems)
                                                            {
                                                                if (listform.JobId == spTreeNodeInformation1.JobId)
                                                                {
                                                                    // Each detail records the form's unique ID and job.
                                                                    // Its differences are the Difference text split on
                                                                    // commas, so "Title,Url" gives two items, while a
                                                                    // null Difference leaves differences unset.
                                                                    ComparisonDetails compareitem = new ComparisonDetails();

                                                                    compareitem.Type = SPTreeNodeType.ListForm;
                                                                    compareitem.UniqueId = listform.ListFormUniqueId;
                                                                    compareitem.JobId = listform.JobId;

                                                                    if (listform.Difference != null)
                                                                        compareitem.differences = listform.Difference.Split(',').ToList();

                                                                    listcomparedetails.Add(compareitem);

                                                                    string listformurl = listform.ListFormUrl;
                                                                    DataGridViewCell cell1 = listFormsline.Cells[index];
                                                                    listFormsline.Image = _liveCompareForm._imageList.Images["form"];
                                                                    cell1.Value = listformurl;

                                                                    // A single "Different" entry turns the whole child
                                                                    // row red. Same entries, deleted entries without a
                                                                    // flag, and added entries without that flag keep the
                                                                    // default colour.
                                                                    if (listform.Flag == "Different")
                                                                    {
                                                                        listFormsline.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                                    }
                                                                }
                                                            }

                                                            // The row icon is shown only in columns that
                                                            // received a value, so jobs that lack the form show
                                                            // a plain blank cell.
                                                            TreeGridCell treecell1 = listFormsline.Cells[index] as TreeGridCell;
                                                            if (treecell1.Value != null && treecell1.Value != "")
                                                            {
                                                                treecell1.ImageVisible = true;
                                                            }
                                                            else
                                                            {
                                                                treecell1.ImageVisible = false;
                                                            }
                                                            // Advances even when no entry matched the job,
                                                            // keeping each column aligned with its nodeInfoList
                                                            // position.
                                                            index = index + 1;
                                                        }

                                                        // Details are sorted by JobId before being stored,
                                                        // so the Tag follows job ID order rather than the
                                                        // order of nodeInfoList.
                                                        List<ComparisonDetails> comparedetails = listcomparedetails.OrderBy(m => m.JobId).ToList();
                                                        listFormsline.Tag = comparedetails;
                                                    }
                                                }
                                            }
                                        }
                                    }

                                    // The parent cell's image is shown only where text was
                                    // written. Every list of the group runs this loop over all
                                    // columns, so the flags are set again from the current cell
                                    // values each time.
                                    TreeGridCell treecell = gridNode.Cells[index1] as TreeGridCell;
                                    if (treecell.Value != null && treecell.Value != "")
                                    {
                                        treecell.ImageVisible = true;
                                    }
                                    else
                                    {
                                        treecell.ImageVisible = false;
                                    }
                                    // Advances for every column, matched or not, so later lists of
                                    // the group write into the correct positions.
                                    index1 = index1 + 1;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An error ends the rebuild where it occurs, and the rows added so far stay in
                    // the grid. The exception is logged under the form and method names.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareForm", "ShowData(ListForms)", ex);
                }
            }
        }
    }
}
