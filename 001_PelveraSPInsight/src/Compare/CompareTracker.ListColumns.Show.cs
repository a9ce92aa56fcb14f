/*
 * Rebuilds a tree grid that compares list columns across compare jobs. It reads source and target
 * list columns through a SharePointContext and keeps the change kinds picked in
 * ownerTracker._treelistView._trackChangesType (source-only, different, same, target-only) as flat
 * CompareListColumnViewModel rows. It then groups those rows by list and adds one top-level grid
 * row per list, with one cell per job in ownerTracker.nodeInfoList, plus one child row per column.
 * Lists and columns are matched by title and web URL (title alone when Scope is 3) for
 * AgentType.DifferentAgent, and by list ID and column ID otherwise. The grid, image list, settings
 * and job list all come from the shared ownerTracker.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;
using SPList = Pelvera.SPInsight.Core.Models.DataModels.List;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class ListColumnTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Rebuilds the whole grid on each call and must touch the grid on its UI thread.
            /// Errors are logged, not rethrown, so a failing call ends normally and leaves the grid
            /// with whatever rows were built before the failure.
            /// </summary>
            public async System.Threading.Tasks.Task TrackChanges()
            {
                try
                {
                    // When called off the UI thread, the method runs itself again on the grid's
                    // thread and returns.
                    if (ownerTracker._treeGridView.InvokeRequired)
                    {
                        // Control.Invoke returns the Task that the UI-thread run of TrackChanges
                        // produced, boxed as object. Casting and awaiting it makes this call
                        // finish only when that run finishes, not when it first yields.
                        await (System.Threading.Tasks.Task)ownerTracker._treeGridView.Invoke(new Func<System.Threading.Tasks.Task>(this.TrackChanges));
                        return;
                    }
                    // Clearing first keeps repeated calls from adding a second copy of every list
                    // row.
                    ownerTracker._treeGridView.Nodes.Clear();
                    var comparer = new CompareListColumnComparer();
                    // The context is disposed at the end of this block, so every query that reads
                    // from it has to be enumerated inside it.
                    using (var context = new SharePointContext(ownerTracker.DBConnectionString.GetConnectionString()))
                    {
                        // Source columns with no targeted column have no counterpart in any
                        // target. This query is deferred and first runs in the Source loop below.
                        var sourceOnlyColumns = context.SourceListColumns.Where(source => source.TargetedListColumns.Count == 0).Distinct();
                        // Target columns whose source's uniqueId is not among the source columns'
                        // uniqueIds. This query is also deferred until the Target loop.
                        var targetOnlyColumns = context.TargetListColumns.Where(targetListColumn => !context.SourceListColumns.Select(sourceListColumn => sourceListColumn.uniqueId).Contains(targetListColumn.SourceListColumn.uniqueId)).Distinct();
                        // AsEnumerable ends the database part of the query, so only the Flag and
                        // null-source filter run on the database side. "Same" rows are picked the
                        // same way on the next line.
                        var differentQuery = (from m in context.TargetListColumns where m.Flag == "Different" && m.SourceListColumn != null select m).AsEnumerable().Select(m => m);
                        var sameQuery = (from m in context.TargetListColumns where m.Flag == "Same" && m.SourceListColumn != null select m).AsEnumerable().Select(m => m);
                        var differentColumns = new List<CompareTargetListColumn>();
                        var sameColumns = new List<CompareTargetListColumn>();

                        // Materialized here, while the context is still open, so later loops and
                        // lookups read loaded objects.
                        differentColumns = differentQuery.ToList();

                        sameColumns = sameQuery.ToList();

                        // Holds both source-side and target-side models. Source-side models carry
                        // no Flag or Difference.
                        var result = new List<CompareListColumnViewModel>();
                        // Each change kind is added only when it is among the selected
                        // track-change types. With none selected, result stays empty and no list
                        // rows are built.
                        if (ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Source))
                        {
                            foreach (var k in sourceOnlyColumns)
                            {
                                var sourceColumn = new CompareListColumnViewModel();
                                sourceColumn.ListId = k.ListId;
                                sourceColumn.ListName = k.ListName;
                                sourceColumn.ListUniqueId = k.ListUniqueId;
                                sourceColumn.ListColumnId = k.ListColumnId;
                                sourceColumn.ListColumnName = k.ListColumnName;
                                sourceColumn.ListColumnUniqueId = k.ListColumnUniqueId;
                                sourceColumn.ParentWebUrl = k.ParentWebUrl;
                                sourceColumn.ImageUrl = k.ImageUrl;
                                sourceColumn.JobId = k.jobId;
                                result.Add(sourceColumn);
                            }
                        }
                        if (ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Different))
                        {
                            foreach (var k in differentColumns)
                            {
                                if (k != null)
                                {
                                    if (k.SourceListColumn != null)
                                    {
                                        var source = new CompareListColumnViewModel();
                                        source.ListId = k.SourceListColumn.ListId;
                                        source.ListName = k.SourceListColumn.ListName;
                                        source.ListUniqueId = k.SourceListColumn.ListUniqueId;
                                        source.ListColumnId = k.SourceListColumn.ListColumnId;
                                        source.ListColumnName = k.SourceListColumn.ListColumnName;
                                        source.ListColumnUniqueId = k.SourceListColumn.ListColumnUniqueId;
                                        source.ParentWebUrl = k.SourceListColumn.ParentWebUrl;
                                        source.ImageUrl = k.SourceListColumn.ImageUrl;
                                        source.JobId = k.SourceListColumn.jobId;
                                        // Several target columns can share one source column, for
                                        // example one source column compared in two jobs. The
                                        // source model is added once when it equals an existing
                                        // row under CompareListColumnComparer, while each target
                                        // model is always added.
                                        if (!result.Contains(source, comparer))
                                        {
                                            result.Add(source);
                                        }
                                    }
                                    // Target-side models copy Flag and Difference so the column
                                    // rows can later be colored and given their detail lists.
                                    var target = new CompareListColumnViewModel();
                                    target.ListId = k.ListId;
                                    target.ListName = k.ListName;
                                    target.ListUniqueId = k.ListUniqueId;
                                    target.ListColumnId = k.ListColumnId;
                                    target.ListColumnName = k.ListColumnName;
                                    target.ListColumnUniqueId = k.ListColumnUniqueId;
                                    target.JobId = k.jobId;
                                    target.Flag = k.Flag;
                                    target.Difference = k.Difference;
                                    target.ParentWebUrl = k.ParentWebUrl;
                                    target.ImageUrl = k.ImageUrl;
                                    result.Add(target);
                                }
                            }
                        }
                        if (ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Same))
                        {
                            foreach (var m in sameColumns)
                            {
                                if (m != null)
                                {
                                    if (m.SourceListColumn != null)
                                    {
                                        var source = new CompareListColumnViewModel();
                                        source.ListId = m.SourceListColumn.ListId;
                                        source.ListName = m.SourceListColumn.ListName;
                                        source.ListUniqueId = m.SourceListColumn.ListUniqueId;
                                        source.ListColumnId = m.SourceListColumn.ListColumnId;
                                        source.ListColumnName = m.SourceListColumn.ListColumnName;
                                        source.ListColumnUniqueId = m.SourceListColumn.ListColumnUniqueId;
                                        source.ParentWebUrl = m.SourceListColumn.ParentWebUrl;
                                        source.ImageUrl = m.SourceListColumn.ImageUrl;
                                        source.JobId = m.SourceListColumn.jobId;
                                        // Same duplicate rule as for different columns: a shared
                                        // source column appears once in result.
                                        if (!result.Contains(source, comparer))
                                        {
                                            result.Add(source);
                                        }
                                    }
                                    var target = new CompareListColumnViewModel();
                                    target.ListId = m.ListId;
                                    target.ListName = m.ListName;
                                    target.ListUniqueId = m.ListUniqueId;
                                    target.ListColumnId = m.ListColumnId;
                                    target.ListColumnName = m.ListColumnName;
                                    target.ListColumnUniqueId = m.ListColumnUniqueId;
                                    target.JobId = m.jobId;
                                    target.Flag = m.Flag;
                                    target.Difference = m.Difference;
                                    target.ParentWebUrl = m.ParentWebUrl;
                                    target.ImageUrl = m.ImageUrl;
                                    result.Add(target);
                                }
                            }
                        }
                        if (ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Target))
                        {
                            // Target-only columns are copied with their Flag and Difference as
                            // stored.
                            foreach (var n in targetOnlyColumns)
                            {
                                var target = new CompareListColumnViewModel();
                                target.ListId = n.ListId;
                                target.ListName = n.ListName;
                                target.ListUniqueId = n.ListUniqueId;
                                target.ListColumnId = n.ListColumnId;
                                target.ListColumnName = n.ListColumnName;
                                target.ListColumnUniqueId = n.ListColumnUniqueId;
                                target.JobId = n.jobId;
                                target.Flag = n.Flag;
                                target.Difference = n.Difference;
                                target.ParentWebUrl = n.ParentWebUrl;
                                target.ImageUrl = n.ImageUrl;
                                result.Add(target);
                            }
                        }
                        // Collects one key per list so that each list gets one top-level row
                        // however many column models point to it.
                        var listProperties = new List<ListProperty>();
                        foreach (var listContentTypemodel in result)
                        {
                            List<ListProperty> matches;
                            // A DifferentAgent model finds its list by title and parent web URL.
                            // Otherwise it finds its list by list ID, and only Id is filled on the
                            // key.
                            if (ownerTracker._agentType == AgentType.DifferentAgent)
                                matches = ownerTracker.compareDataModelList.Where(lst => lst.Title == listContentTypemodel.ListName && lst.ParentWebUrl == listContentTypemodel.ParentWebUrl).Select(lst => new ListProperty() { Title = lst.Title, Url = lst.ParentWebUrl }).ToList();
                            else
                                matches = ownerTracker.compareDataModelList.Where(lst => lst.ID == listContentTypemodel.ListId).Select(lst => new ListProperty() { Id = lst.ID }).ToList();
                            foreach (var lstproperty in matches)
                            {
                                bool count = false;
                                if (ownerTracker._agentType == AgentType.DifferentAgent)
                                {
                                    // With Scope 3, keys are compared by title only. For example,
                                    // two "Tasks" lists under different webs give a single key,
                                    // the first one seen, so both end up on one row.
                                    if (ownerTracker._settings[0].Scope == 3)
                                        count = listProperties.Where(m1 => m1.Title == lstproperty.Title).Count() > 0;
                                    else
                                        count = listProperties.Where(m1 => m1.Url == lstproperty.Url && m1.Title == lstproperty.Title).Count() > 0;
                                }
                                else
                                {
                                    count = listProperties.Where(m1 => m1.Id == lstproperty.Id).Count() > 0;
                                }

                                // Keeps only the first key for each title, URL-and-title, or ID.
                                if (!count)
                                    listProperties.Add(lstproperty);
                            }
                        }
                        // The duplicate check above already makes the keys distinct; the HashSet
                        // only drops the same instance twice unless ListProperty overrides equality.
                        foreach (var listproperty in new HashSet<ListProperty>(listProperties))
                        {
                            // All lists that share this key, usually one per job. Each one fills
                            // its own job's cell on the same row.
                            var lists = new List<SPList>();
                            if (ownerTracker._agentType == AgentType.DifferentAgent)
                            {
                                if (ownerTracker._settings[0].Scope == 3)
                                    lists = ownerTracker.compareDataModelList.Where(m => m.Title == listproperty.Title).AsEnumerable().ToList();
                                else
                                    lists = ownerTracker.compareDataModelList.Where(m => m.ParentWebUrl == listproperty.Url && m.Title == listproperty.Title).AsEnumerable().ToList();
                            }
                            else
                            {
                                lists = ownerTracker.compareDataModelList.Where(m => m.ID == listproperty.Id).AsEnumerable().ToList();
                            }

                            TreeGridNode listNode = null;
                            // Adds the empty top-level row. Off the UI thread the add is posted
                            // through the WPF dispatcher and awaited, so listNode is set before
                            // use.
                            if (ownerTracker._treeGridView.InvokeRequired)
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => { listNode = ownerTracker._treeGridView.Nodes.Add(""); }));
                            else
                                listNode = ownerTracker._treeGridView.Nodes.Add("");

                            foreach (var list in lists)
                            {
                                // i is the cell index and follows the position of a job in
                                // ownerTracker.nodeInfoList. It starts again at 0 for each list, so each list walks
                                // every job column.
                                var i = 0;
                                // Walking every job for every list moves i in step with the job
                                // columns, so a list writes only into the cell of its own job.
                                foreach (var job in ownerTracker.nodeInfoList)
                                {
                                    // Only the job that this list belongs to gets its cell text,
                                    // image and column rows set.
                                    if (list.JobId == job.JobId)
                                    {
                                        string listpath = "";
                                        // Scope 3 and root-web lists show "RootFolder[Title]", and
                                        // Scope 3 lists in other webs add a space before the
                                        // bracket. In any other scope a list outside the root web
                                        // gets "ParentWebUrl/RootFolder [Title]", so ParentWebUrl
                                        // "/sites/hr", RootFolder "Docs" and Title "Documents"
                                        // give "/sites/hr/Docs [Documents]".
                                        if (ownerTracker._settings[0].Scope == 3)
                                        {
                                            if (list.ParentWebUrl == "/")
                                                listpath = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            else
                                                listpath = string.Format("{0} [{1}]", list.RootFolder, list.Title);
                                        }
                                        else
                                        {
                                            if (list.ParentWebUrl == "/")
                                                listpath = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            else
                                                listpath = string.Format("{0}/{1} [{2}]", list.ParentWebUrl, list.RootFolder, list.Title);
                                        }

                                        // The image key is the file name of ImageUrl without its
                                        // query. For example, "/_layouts/images/itdl.png?rev=2"
                                        // becomes "itdl.png". The row image is set by each matched
                                        // list, so the last one wins.
                                        listNode.Image = ownerTracker._imageList.Images[System.IO.Path.GetFileName(list.ImageUrl).Split('?').First()];
                                        // list itself comes from compareDataModelList, so at least
                                        // one entry has the same SiteUrl and RootFolder. The
                                        // tooltip is that entry's SiteUrl, a "/", then RootFolder.
                                        var modelnew = ownerTracker.compareDataModelList.Where(m => m.SiteUrl == list.SiteUrl && m.RootFolder == list.RootFolder).Select(m => new { Url = m.SiteUrl + "/" + m.RootFolder }).FirstOrDefault();
                                        var cell = listNode.Cells[i];
                                        cell.Value = listpath;
                                        cell.ToolTipText = modelnew.Url;
                                        // Column rows are built only for lists that carry
                                        // ListFields. A list without them still gets its cell
                                        // text.
                                        if (list.ListFields != null)
                                        {
                                            List<string> listcolumns = new List<string>();
                                            // Gathers the column keys of this list from result.
                                            // DifferentAgent uses column names, matched by list
                                            // title (and parent web URL unless Scope is 3), while
                                            // other agents use column IDs matched by list ID.
                                            foreach (var listcolumn in result)
                                            {
                                                if (ownerTracker._agentType == AgentType.DifferentAgent)
                                                {

                                                    if (ownerTracker._settings[0].Scope == 3)
                                                    {
                                                        if (listcolumn.ListName == list.Title)
                                                            listcolumns.Add(listcolumn.ListColumnName);
                                                    }
                                                    else if (listcolumn.ParentWebUrl == list.ParentWebUrl && listcolumn.ListName == list.Title)
                                                    {
                                                        listcolumns.Add(listcolumn.ListColumnName);
                                                    }

                                                }
                                                else
                                                {
                                                    if (listcolumn.ListId == list.ID)
                                                        listcolumns.Add(listcolumn.ListColumnId);
                                                }
                                            }

                                            // Source and target models of one column share a key,
                                            // so the set turns them into a single child row.
                                            foreach (var listColumn in new HashSet<string>(listcolumns))
                                            {
                                                List<ComparisonDetails> lstcmpmodel = new List<ComparisonDetails>();
                                                // Only the first list in lists builds child rows.
                                                // Its query below spans all jobs, so one row gets
                                                // every job's value, and later lists in the group
                                                // add none. This avoids duplicate rows.
                                                if (list == lists[0])
                                                {
                                                    // k is the job column index for this child row and
                                                    // follows the same job order as i.
                                                    var k = 0;
                                                    List<CompareListColumnViewModel> listcmpmodel = new List<CompareListColumnViewModel>();
                                                    if (ownerTracker._agentType == AgentType.DifferentAgent)
                                                    {
                                                        if (ownerTracker._settings[0].Scope == 3)
                                                            listcmpmodel = result.Where(m => m.ListName == list.Title && m.ListColumnName == listColumn).ToList();
                                                        else
                                                            listcmpmodel = result.Where(m => m.ParentWebUrl == list.ParentWebUrl && m.ListName == list.Title && m.ListColumnName == listColumn).ToList();
                                                    }
                                                    else
                                                    {
                                                        // For non-DifferentAgent lists the key is the column
                                                        // ID, so rows match on list ID and column ID.
                                                        listcmpmodel = result.Where(m => m.ListId == list.ID && m.ListColumnId == listColumn).ToList();
                                                    }
                                                    // A key with no matching model adds no child row.
                                                    if (listcmpmodel.Count > 0)
                                                    {
                                                        TreeGridNode listColumnrow = null;
                                                        if (ownerTracker._treeGridView.InvokeRequired)
                                                        {
                                                            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => { listColumnrow = listNode.Nodes.Add(""); }));
                                                        }
                                                        else
                                                        {
                                                            listColumnrow = listNode.Nodes.Add("");
                                                        }
                                                        // The outer loop over jobs keeps k aligned with the
                                                        // cell for each job. Inside it, every model of that
                                                        // job adds a detail, and the last one sets the cell
                                                        // text.
                                                        foreach (var node in ownerTracker.nodeInfoList)
                                                        {
                                                            foreach (var cmpmodel in listcmpmodel)
                                                            {
                                                                if (cmpmodel.JobId == node.JobId)
                                                                {
                                                                    ComparisonDetails abc = new ComparisonDetails();
                                                                    abc.Type = SPTreeNodeType.List_Column;
                                                                    abc.UniqueId = cmpmodel.ListColumnUniqueId;
                                                                    abc.JobId = cmpmodel.JobId;
                                                                    // Difference is a comma-separated list. For example,
                                                                    // "Title,Required" becomes two entries. A null
                                                                    // Difference leaves differences unset.
                                                                    if (cmpmodel.Difference != null)
                                                                        abc.differences = cmpmodel.Difference.Split(',').ToList();
                                                                    lstcmpmodel.Add(abc);
                                                                    var listcolumnname = cmpmodel.ListColumnName;
                                                                    DataGridViewCell xyz = listColumnrow.Cells[k];
                                                                    // Each matched cell resets the row image to the
                                                                    // "Field" entry of the shared image list.
                                                                    listColumnrow.Image = ownerTracker._imageList.Images["Field"];
                                                                    xyz.Value = listcolumnname;
                                                                    // DefaultCellStyle belongs to the row, so one
                                                                    // "Different" model colors every job's cell red.
                                                                    if (cmpmodel.Flag == "Different")
                                                                        listColumnrow.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                                }
                                                            }
                                                            // The cell image shows only when the cell holds a
                                                            // value that is neither null nor the empty string
                                                            // literal. Job columns with no matching model stay
                                                            // without an image.
                                                            TreeGridCell cellvalue = (listColumnrow.Cells[k] as TreeGridCell);
                                                            if (cellvalue.Value != null && cellvalue.Value != (object)"")
                                                                cellvalue.ImageVisible = true;
                                                            else
                                                                cellvalue.ImageVisible = false;
                                                            k++;
                                                        }
                                                        // Sorting by JobId makes the order of the details on
                                                        // the row independent of the job order in ownerTracker.nodeInfoList.
                                                        lstcmpmodel = lstcmpmodel.OrderBy(m => m.JobId).ToList();
                                                        // The row's Tag holds one ComparisonDetails per
                                                        // matching model, ordered by JobId.
                                                        listColumnrow.Tag = lstcmpmodel;
                                                    }
                                                }

                                            }
                                        }
                                    }
                                    // Runs for every job, including jobs that do not match this
                                    // list. The image of each top-level cell therefore reflects
                                    // whether some list in the group has written its text so far.
                                    var value = listNode.Cells[i] as TreeGridCell;
                                    if (value.Value != null && value.Value != (object)"")
                                        value.ImageVisible = true;
                                    else
                                        value.ImageVisible = false;
                                    // Advances to the next job's cell. i starts at 0 again for the
                                    // next list in the group.
                                    i++;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The exception is logged under LiveCompareForm, ListColumns and
                    // TrackChanges() and then swallowed, so the caller's await completes without
                    // an error.
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareForm", "ListColumns", "TrackChanges()", ex);
                }
            }
        }
    }
}
