/*
 * Builds the comparison view for list user custom actions: it reads source and target action rows
 * from the comparison database, turns them into view models for each change type the user
 * selected, and writes them into a tree grid. Changes are first gathered into one flat list, then
 * grouped by list, either by title and parent web URL when the agent type is DifferentAgent or by
 * list ID otherwise. Each group becomes a top-level row whose cells hold that list as seen by each
 * job, and each distinct action name or ID becomes a child row holding that action per job. Child
 * rows carry their per-job comparison details in Tag. All grid work expects the grid's UI thread,
 * and the database context lives only for one call.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using System.Windows.Forms;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using System.IO;
using Pelvera.Windows.Application.Logging;


namespace Pelvera.SPInsight.Compare
{
   public partial class CompareTracker : IDisposable
    {
        internal partial class UserCustomActionResultTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Fills the tree grid with one top-level row per list and one child row per action of
            /// that list; each job in ownerTracker.nodeInfoList gets its own column. It is async void, so
            /// callers cannot await it, and any exception is caught and logged here instead of
            /// reaching the caller.
            /// </summary>
            public async void ShowUserCustomActions()
            {
                // The outer try reaches the whole body, so a failed query, a missing image key or
                // a bad cast is logged at the end and does not reach the dispatcher that ran this
                // method.
                try
                {
                    // Called from another thread, the method queues itself on the grid's thread
                    // with BeginInvoke and returns at once. The body below therefore starts with
                    // InvokeRequired false, so the later dispatcher branches are used only if that
                    // changes while the method runs.
                    if (ownerTracker._treeGridView.InvokeRequired)
                    {
                        ownerTracker._treeGridView.BeginInvoke(new Action(this.ShowUserCustomActions));
                        return;
                    }
                    // Clearing first means each call replaces all rows. Calling it again does not
                    // append a second copy of every list.
                    ownerTracker._treeGridView.Nodes.Clear();
                    // The comparer is used only with Contains on changes. Several target rows can
                    // point to one source action, and it keeps that source action from being added
                    // more than once.
                    var comparer = new Pelvera.SPInsight.Core.Compare.ViewModels.CompareUserCustomActionComparer();
                    // A new context is opened on every call and disposed in the finally below, so
                    // no entity or query outlives this method.
                    var context = new Pelvera.SPInsight.Core.Models.DataModels.SharePointContext(ownerTracker.DBConnectionString.GetConnectionString());

                    // The inner try/finally only disposes the context. Any exception still travels
                    // on to the outer catch.
                    try
                    {
                        var source_actions = new List<CompareTargetUserCustomAction>();
                        var target_actions = new List<CompareTargetUserCustomAction>();
                        // Source actions with no targeted counterpart feed the New branch. This
                        // query is deferred and only reaches the database if that branch
                        // enumerates it.
                        var source_actions_difference = (from source in context.SourceListUserCustomActions
                                                         where source.TargetedUserCustomActions.Count == 0
                                                         select source).Distinct();
                        // Target actions whose source action's uniqueId is not among the source
                        // actions feed the Deleted branch. This query is also deferred until that
                        // branch enumerates it.
                        var target_actions_difference = (from targetListUserCustomAction in context.TargetListUserCustomActions
                                                         where !context.SourceListUserCustomActions.Select(sourceListUserCustomAction => sourceListUserCustomAction.uniqueId).Contains(targetListUserCustomAction.SourceUserCustomAction.uniqueId)
                                                         select targetListUserCustomAction).Distinct();

                        // Target rows flagged "Different" that still have a source action. The
                        // Modified branch walks these.
                        var source_actions_collection = from m in context.TargetListUserCustomActions
                                                        where m.Flag == "Different" && m.SourceUserCustomAction != null
                                                        select m;

                        // Target rows flagged "Same" that have a source action. The Renamed branch
                        // walks these.
                        var target_actions_collection = from m in context.TargetListUserCustomActions
                                                        where m.Flag == "Same" && m.SourceUserCustomAction != null
                                                        select m;

                        // ToList runs both flag queries here, whichever change types are selected,
                        // so the loops below walk in-memory lists.
                        source_actions = source_actions_collection.AsEnumerable().Select(m => m).ToList();
                        target_actions = target_actions_collection.AsEnumerable().Select(m => m).ToList();


                        // changes gathers view models from every selected branch, source side and
                        // target side alike. Later steps group and look up actions only through
                        // this list.
                        var changes = new List<Pelvera.SPInsight.Core.Compare.ViewModels.CompareUserCustomActionViewModel>();

                        // Each branch runs only if its type is in _trackChangesType. If no type is
                        // selected, changes stays empty and only rows for no lists get built.
                        if (ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.New))
                        {
                            // Each New source action becomes one view model. Flag and Difference
                            // are left unset, so these rows are never coloured red and get no
                            // differences in their details.
                            foreach (var not in source_actions_difference)
                            {
                                var df = new Pelvera.SPInsight.Core.Compare.ViewModels.CompareUserCustomActionViewModel();
                                df.ListId = not.ListId;
                                df.ListName = not.ListName;
                                df.ListUniqueId = not.ListUniqueId;
                                df.UserCustomActionId = not.UserCustomActionId;
                                df.UserCustomActionName = not.UserCustomActionName;
                                df.UserCustomActionUniqueId = not.UserCustomActionUniqueId;
                                df.ParentWebUrl = not.ParentWebUrl;
                                df.ImageUrl = not.ImageUrl;
                                df.JobId = not.jobId;
                                changes.Add(df);

                            }
                        }

                        // For each "Different" target row, the source-side model is added once and
                        // the target-side model is always added. Both sides of a modified action
                        // then appear under their own jobs in the same child row.
                        if (ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Modified))
                        {
                            foreach (var tActions in source_actions)
                            {
                                // Null rows are skipped. Only the source-side copy depends on
                                // SourceUserCustomAction, although the query already required it
                                // to be set.
                                if (tActions != null)
                                {
                                    if (tActions.SourceUserCustomAction != null)
                                    {
                                        var sourceAction = new Pelvera.SPInsight.Core.Compare.ViewModels.CompareUserCustomActionViewModel();
                                        sourceAction.ListId = tActions.SourceUserCustomAction.ListId;
                                        sourceAction.ListName = tActions.SourceUserCustomAction.ListName;
                                        sourceAction.ListUniqueId = tActions.SourceUserCustomAction.ListUniqueId;
                                        sourceAction.UserCustomActionId = tActions.SourceUserCustomAction.UserCustomActionId;
                                        sourceAction.UserCustomActionName = tActions.SourceUserCustomAction.UserCustomActionName;
                                        sourceAction.UserCustomActionUniqueId = tActions.SourceUserCustomAction.UserCustomActionUniqueId;
                                        sourceAction.ParentWebUrl = tActions.SourceUserCustomAction.ParentWebUrl;
                                        sourceAction.ImageUrl = tActions.SourceUserCustomAction.ImageUrl;
                                        sourceAction.JobId = tActions.SourceUserCustomAction.jobId;
                                        // Example: two target rows share one source action. The
                                        // first adds the source model. For the second, the
                                        // comparer finds it already in changes, so only its target
                                        // model is added.
                                        if ((changes.Contains(sourceAction, comparer) == false))
                                            changes.Add(sourceAction);
                                    }
                                    // The target-side model also carries Flag and Difference.
                                    // These later decide the red text and the differences list in
                                    // the child row's details.
                                    var targetAction = new Pelvera.SPInsight.Core.Compare.ViewModels.CompareUserCustomActionViewModel();
                                    targetAction.ListId = tActions.ListId;
                                    targetAction.ListName = tActions.ListName;
                                    targetAction.ListUniqueId = tActions.ListUniqueId;
                                    targetAction.UserCustomActionId = tActions.UserCustomActionId;
                                    targetAction.UserCustomActionName = tActions.UserCustomActionName;
                                    targetAction.UserCustomActionUniqueId = tActions.UserCustomActionUniqueId;
                                    targetAction.JobId = tActions.jobId;
                                    targetAction.Flag = tActions.Flag;
                                    targetAction.Difference = tActions.Difference;
                                    targetAction.ParentWebUrl = tActions.ParentWebUrl;
                                    targetAction.ImageUrl = tActions.ImageUrl;
                                    changes.Add(targetAction);
                                }
                            }
                        }

                        // Works the same way as the Modified branch, but over the "Same" rows. So
                        // Flag here is "Same" and the child row is not coloured red.
                        if (ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Renamed))
                        {
                            foreach (var tActions in target_actions)
                            {
                                if (tActions != null)
                                {
                                    if (tActions.SourceUserCustomAction != null)
                                    {
                                        var sourceAction = new Pelvera.SPInsight.Core.Compare.ViewModels.CompareUserCustomActionViewModel();
                                        sourceAction.ListId = tActions.SourceUserCustomAction.ListId;
                                        sourceAction.ListName = tActions.SourceUserCustomAction.ListName;
                                        sourceAction.ListUniqueId = tActions.SourceUserCustomAction.ListUniqueId;
                                        sourceAction.UserCustomActionId = tActions.SourceUserCustomAction.UserCustomActionId;
                                        sourceAction.UserCustomActionName = tActions.SourceUserCustomAction.UserCustomActionName;
                                        sourceAction.UserCustomActionUniqueId = tActions.SourceUserCustomAction.UserCustomActionUniqueId;
                                        sourceAction.ParentWebUrl = tActions.SourceUserCustomAction.ParentWebUrl;
                                        sourceAction.ImageUrl = tActions.SourceUserCustomAction.ImageUrl;
                                        sourceAction.JobId = tActions.SourceUserCustomAction.jobId;
                                        // Uses the same comparer check as the Modified branch. A
                                        // source action already added there is not added again
                                        // when both types are selected.
                                        if ((changes.Contains(sourceAction, comparer) == false))
                                            changes.Add(sourceAction);
                                    }
                                    // The target-side model is added without any check, so each
                                    // target row gives exactly one entry.
                                    var targetAction = new Pelvera.SPInsight.Core.Compare.ViewModels.CompareUserCustomActionViewModel();
                                    targetAction.ListId = tActions.ListId;
                                    targetAction.ListName = tActions.ListName;
                                    targetAction.ListUniqueId = tActions.ListUniqueId;
                                    targetAction.UserCustomActionId = tActions.UserCustomActionId;
                                    targetAction.UserCustomActionName = tActions.UserCustomActionName;
                                    targetAction.UserCustomActionUniqueId = tActions.UserCustomActionUniqueId;
                                    targetAction.JobId = tActions.jobId;
                                    targetAction.Flag = tActions.Flag;
                                    targetAction.Difference = tActions.Difference;
                                    targetAction.ParentWebUrl = tActions.ParentWebUrl;
                                    targetAction.ImageUrl = tActions.ImageUrl;
                                    changes.Add(targetAction);
                                }


                            }
                        }

                        // Each target action whose source action is missing is listed only on the
                        // target side, with its own Flag and Difference.
                        if (ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Deleted))
                        {
                            foreach (var tActions in target_actions_difference)
                            {

                                var deletedAction = new Pelvera.SPInsight.Core.Compare.ViewModels.CompareUserCustomActionViewModel();
                                deletedAction.ListId = tActions.ListId;
                                deletedAction.ListName = tActions.ListName;
                                deletedAction.ListUniqueId = tActions.ListUniqueId;
                                deletedAction.UserCustomActionId = tActions.UserCustomActionId;
                                deletedAction.UserCustomActionName = tActions.UserCustomActionName;
                                deletedAction.UserCustomActionUniqueId = tActions.UserCustomActionUniqueId;
                                deletedAction.JobId = tActions.jobId;
                                deletedAction.Flag = tActions.Flag;
                                deletedAction.Difference = tActions.Difference;
                                deletedAction.ParentWebUrl = tActions.ParentWebUrl;
                                deletedAction.ImageUrl = tActions.ImageUrl;
                                changes.Add(deletedAction);

                            }
                        }

                        // listProperties gets one key per list that has at least one change. Each
                        // key later becomes exactly one top-level row.
                        var listProperties = new List<ListProperty>();

                        foreach (var listFormmodel in changes)
                        {

                            List<ListProperty> list1;
                            // With DifferentAgent, list IDs do not match across jobs, so lists are
                            // found by Title and ParentWebUrl and the key holds Title and Url
                            // only. Otherwise the key holds only the list ID.
                            if (ownerTracker._agentType == AgentType.DifferentAgent)
                            {
                                list1 = ownerTracker.compareDataModelList.Where(lst => lst.Title == listFormmodel.ListName && lst.ParentWebUrl == listFormmodel.ParentWebUrl).Select(lst => new ListProperty { Title = lst.Title, Url = lst.ParentWebUrl }).ToList();
                            }
                            else
                            {
                                list1 = ownerTracker.compareDataModelList.Where(lst => lst.ID == listFormmodel.ListId).Select(lst => new ListProperty { Id = lst.ID }).ToList();
                            }


                            foreach (var lstproperty in list1)
                            {
                                bool found = false;
                                // The duplicate test matches the key that list1 actually
                                // filled: Title under scope 3, Title and Url otherwise, and Id
                                // when the agent is the same.
                                if (ownerTracker._agentType == AgentType.DifferentAgent)
                                {
                                    // Under scope 3 only the Title is compared. For example, two
                                    // "Tasks" lists in different webs produce one key, and so one
                                    // top-level row.
                                    if (ownerTracker._settings[0].Scope == 3)
                                    {
                                        found = listProperties.Where(lst => lst.Title == lstproperty.Title).Count() > 0;
                                    }
                                    else
                                    {
                                        found = listProperties.Where(lst => lst.Title == lstproperty.Title && lst.Url == lstproperty.Url).Count() > 0;
                                    }
                                }
                                else
                                {
                                    found = listProperties.Where(lst => lst.Id == lstproperty.Id).Count() > 0;
                                }

                                // Only the first key for a list is kept. Several changes on the
                                // same list add nothing more.
                                if ((found == false)) { listProperties.Add(lstproperty); }
                            }
                        }

                        // HashSet dedupes by the Equals of ListProperty, which this file does not show; the
                        // found checks above already filter duplicates on the chosen key.
                        var distinctListProperties = new HashSet<ListProperty>(listProperties);

                        // Each distinct key makes one top-level row. Rows appear in the order the
                        // keys were first met while walking changes.
                        foreach (var listproperty in distinctListProperties)
                        {

                            // lists holds every compared list with this key, normally one for each
                            // job that has it. Each of them fills its own cell of the same row.
                            var lists = new List<Pelvera.SPInsight.Core.Models.DataModels.List>();
                            if (ownerTracker._agentType == AgentType.DifferentAgent)
                            {
                                if (ownerTracker._settings[0].Scope == 3)
                                {
                                    lists = ownerTracker.compareDataModelList.Where(m => m.Title == listproperty.Title).AsEnumerable().ToList();
                                }
                                else
                                {
                                    lists = ownerTracker.compareDataModelList.Where(m => m.Title == listproperty.Title && m.ParentWebUrl == listproperty.Url).AsEnumerable().ToList();
                                }
                            }
                            else
                            {
                                lists = ownerTracker.compareDataModelList.Where(m => m.ID == listproperty.Id).AsEnumerable().ToList();
                            }
                            // The row is created before any list is checked, so a key with no
                            // matching lists still leaves an empty top-level row.
                            TreeGridNode listRow = null;
                            if (ownerTracker._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    listRow = ownerTracker._treeGridView.Nodes.Add("");
                                }));
                            }
                            else
                            {
                                listRow = ownerTracker._treeGridView.Nodes.Add("");
                            }
                            // The outer loop visits each list with this key. The inner loop visits
                            // each job, and only the job whose JobId matches this list writes a
                            // cell.
                            foreach (Pelvera.SPInsight.Core.Models.DataModels.List list in lists)
                            {
                                int listColumn = 0;
                                // Columns follow the order of ownerTracker.nodeInfoList: listColumn advances once
                                // per job, whether or not this list belongs to that job, so cell N
                                // always belongs to the Nth job.
                                foreach (var jobNode in ownerTracker.nodeInfoList)
                                {
                                    if (list.JobId == jobNode.JobId)
                                    {
                                        // The title depends on scope and web. In the root web
                                        // ("/") it is "RootFolder[Title]", with no space. Under
                                        // scope 3 it is "RootFolder [Title]". Otherwise the parent
                                        // web URL comes first, so ParentWebUrl "/sites/a",
                                        // RootFolder "Docs" and Title "Documents" give
                                        // "/sites/a/Docs [Documents]".
                                        string listtitle = "";
                                        if (ownerTracker._settings[0].Scope == 3)
                                        {
                                            if (list.ParentWebUrl == "/")
                                            {
                                                listtitle = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            }
                                            else
                                            {
                                                listtitle = string.Format("{0} [{1}]", list.RootFolder, list.Title);
                                            }
                                        }
                                        else
                                        {
                                            if (list.ParentWebUrl == "/")
                                            {
                                                listtitle = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            }
                                            else
                                            {
                                                listtitle = string.Format("{0}/{1} [{2}]", list.ParentWebUrl, list.RootFolder, list.Title);
                                            }
                                        }

                                        // The image key is the file name of ImageUrl without its
                                        // query string, so "/img/doc.png?v=2" gives "doc.png". The
                                        // row image is shared, so the last matching list sets it.
                                        listRow.Image = ownerTracker._imageList.Images[Path.GetFileName(list.ImageUrl).Split('?').First()];

                                        // The tooltip is this list's SiteUrl joined to its
                                        // RootFolder with "/".
                                        var listurll = ownerTracker.compareDataModelList.Where(m => m == list).Select(m => new
                                        {
                                            Url = m.SiteUrl + "/" + m.RootFolder
                                        }).FirstOrDefault();

                                        // The list's title and tooltip go into the cell of this
                                        // job's column. Columns of jobs without this list keep no
                                        // value.
                                        var urltest = listRow.Cells[listColumn];
                                        urltest.Value = listtitle;
                                        urltest.ToolTipText = listurll.Url;

                                        // Child rows are made only when ListUserCustomActions is
                                        // non-null. Their names and IDs come from changes, not
                                        // from that collection.
                                        if (list.ListUserCustomActions != null)
                                        {
                                            // Collects the action name for each change on this
                                            // list (DifferentAgent) or the action ID (same agent).
                                            // The same key is used below to group a child row's
                                            // actions.
                                            var listUserCustomActionviewModel = new List<string>();

                                            foreach (var scchange in changes)
                                            {

                                                if (ownerTracker._agentType == AgentType.DifferentAgent)
                                                {
                                                    if (ownerTracker._settings[0].Scope == 3)
                                                    {
                                                        if (scchange.ListName == list.Title)
                                                            listUserCustomActionviewModel.Add(scchange.UserCustomActionName);
                                                    }
                                                    else
                                                    {
                                                        if (scchange.ParentWebUrl == list.ParentWebUrl && scchange.ListName == list.Title)
                                                            listUserCustomActionviewModel.Add(scchange.UserCustomActionName);
                                                    }
                                                }
                                                else
                                                {
                                                    if (scchange.ListId == list.ID)
                                                        listUserCustomActionviewModel.Add(scchange.UserCustomActionId);
                                                }
                                            }

                                            // The HashSet gives one child row per distinct name or
                                            // ID. The source-side and target-side models of one
                                            // action share a name, so they fall into the same row.
                                            var chart1 = new HashSet<string>(listUserCustomActionviewModel);

                                            foreach (var listUserCustomAction in chart1)
                                            {
                                                // Child rows are built only while visiting the first
                                                // list in lists. Otherwise every job's copy of the
                                                // list would add the same children again under one
                                                // top-level row.
                                                if (list == lists[0])
                                                {
                                                    // std is the column index for this child row. It
                                                    // starts at 0 and moves on once per job, just as
                                                    // listColumn does for the parent row.
                                                    var std = 0;
                                                    // jobdetails collects one ComparisonDetails per
                                                    // matching action across all jobs. It is stored on
                                                    // the child row once its cells are filled.
                                                    var jobdetails = new List<Pelvera.SPInsight.Core.Models.ComparisonDetails>();
                                                    var actions = new List<Pelvera.SPInsight.Core.Compare.ViewModels.CompareUserCustomActionViewModel>();
                                                    // actions holds every change, from any job, for this
                                                    // list and this action key. The columns below spread
                                                    // them out by JobId.
                                                    if (ownerTracker._agentType == AgentType.DifferentAgent)
                                                    {
                                                        if (ownerTracker._settings[0].Scope == 3)
                                                        {
                                                            actions = changes.Where(m => m.ListName == list.Title && m.UserCustomActionName == listUserCustomAction).ToList();
                                                        }
                                                        else
                                                        {
                                                            actions = changes.Where(m => m.ListName == list.Title && m.ParentWebUrl == list.ParentWebUrl && m.UserCustomActionName == listUserCustomAction).ToList();
                                                        }
                                                    }
                                                    else
                                                    {
                                                        actions = changes.Where(m => m.ListId == list.ID && m.UserCustomActionId == listUserCustomAction).ToList();
                                                    }


                                                    // If no change matches, no child row is added. This
                                                    // can happen when a list-name change was gathered
                                                    // for a different ParentWebUrl than this list's.
                                                    if (actions.Count > 0)
                                                    {

                                                        TreeGridNode listRow1 = null;
                                                        if (ownerTracker._treeGridView.InvokeRequired)
                                                        {
                                                            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                                            {
                                                                listRow1 = listRow.Nodes.Add("");
                                                            }));
                                                        }
                                                        else
                                                        {
                                                            listRow1 = listRow.Nodes.Add("");
                                                        }

                                                        // Within one child row, column std is the job's
                                                        // position in ownerTracker.nodeInfoList. If several actions share a
                                                        // job, the last one overwrites the cell, while each
                                                        // of them still adds its own details entry.
                                                        foreach (var columnJob in ownerTracker.nodeInfoList)
                                                        {
                                                            foreach (var actionChanges in actions)
                                                            {
                                                                if (actionChanges.JobId == columnJob.JobId)
                                                                {
                                                                    // Each matching action gets its own details entry,
                                                                    // with type CustomAction, the action's unique ID and
                                                                    // its job.
                                                                    var details = new ComparisonDetails();
                                                                    details.Type = SPTreeNodeType.CustomAction;
                                                                    details.UniqueId = actionChanges.UserCustomActionUniqueId;
                                                                    details.JobId = actionChanges.JobId;


                                                                    if (actionChanges.Difference != null)
                                                                    {
                                                                        // Difference is a comma-separated string of names,
                                                                        // so "Title,Location" becomes ["Title", "Location"].
                                                                        // A null Difference leaves differences unset.
                                                                        details.differences = actionChanges.Difference.Split(',').ToList();
                                                                    }

                                                                    jobdetails.Add(details);

                                                                    var value = actionChanges.UserCustomActionName;
                                                                    DataGridViewCell cell1 = listRow1.Cells[std];

                                                                    // The CustomAction image is set on the row whenever
                                                                    // any job matches. Its visibility is then decided
                                                                    // cell by cell below.
                                                                    listRow1.Image = ownerTracker._imageList.Images["CustomAction"];
                                                                    cell1.Value = value;

                                                                    // One "Different" action in any job colours the
                                                                    // whole child row red, since the colour is set on
                                                                    // the row's default style and never reset.
                                                                    if (actionChanges.Flag == "Different")
                                                                        listRow1.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                                }
                                                            }

                                                            // After each job's actions are written, the cell's
                                                            // image is shown only if the cell got a value.
                                                            // Columns of jobs that lack this action show no
                                                            // image.
                                                            var actionTreeGridCell = listRow1.Cells[std] as TreeGridCell;
                                                            if (actionTreeGridCell.Value != null && actionTreeGridCell.Value != "")
                                                            {
                                                                actionTreeGridCell.ImageVisible = true;
                                                            }
                                                            else
                                                                actionTreeGridCell.ImageVisible = false;
                                                            std++;
                                                        }

                                                        // Details are sorted by JobId before being stored in
                                                        // Tag, whatever order the jobs have in
                                                        // ownerTracker.nodeInfoList.
                                                        jobdetails = jobdetails.OrderBy(m => m.JobId).ToList();
                                                        listRow1.Tag = jobdetails;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    // This runs for every job column, whether or not the job
                                    // matched this list. It is repeated for each list in lists, so
                                    // the final image setting reflects the cell values after the
                                    // last list.
                                    var dataGridViewItemTreeGridCell = listRow.Cells[listColumn] as TreeGridCell;
                                    if (dataGridViewItemTreeGridCell.Value != null && dataGridViewItemTreeGridCell.Value != "")
                                    {
                                        dataGridViewItemTreeGridCell.ImageVisible = true;
                                    }
                                    else
                                        dataGridViewItemTreeGridCell.ImageVisible = false;
                                    // listColumn moves on for every job. This keeps the column
                                    // index in line with the job position for the next job.
                                    listColumn++;
                                }
                            }
                        }
                    }
                    finally
                    {
                        // The context is disposed whether the grid fills fully or an exception is
                        // thrown partway, so rows already added stay in the grid.
                        if (context != null)
                            context.Dispose();
                    }
                }
                catch (Exception ex)
                {
                    // An exception is written to the error log under these fixed labels and is not
                    // rethrown. The grid keeps whatever rows were added before the failure.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareForm", "ShowData(ListForms)", ex);
                }
            }
        }

    }

   }
