/*
 * Builds the workflow-association section of the compare tree grid from comparison results stored
 * in the database. ShowData reads source and target list workflow associations through a
 * SharePointContext. It turns the rows for each selected change type into one flat list of view
 * models, then finds the distinct lists those models belong to. It adds one parent row per list
 * and one child row per distinct workflow, filling one column per job in the form's node
 * information list. Matching uses list title and web URL for DifferentAgent and list ID otherwise,
 * and Scope 3 drops the URL.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Threading;
using System.Linq.Expressions;
using System.Data.Entity.Core.Objects;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.UserControls;
using System.IO;
using System.Drawing;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class ListWorkflowTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Rebuilds the whole tree from scratch on each call, because it clears existing nodes
            /// before reading anything. It needs the form's compare data model list, node info
            /// list, settings and image list to be filled first. It returns once every row has been
            /// added or an exception has been logged.
            /// </summary>
            private async Task ShowData()
            {
                try
                {
                    // Tree grid nodes must be touched on the thread that created the control, so a
                    // call from another thread re-enters itself there.
                    if (compareForm._treeGridView.InvokeRequired)
                    {
                        // Control.Invoke runs ShowData on the UI thread and hands back its Task,
                        // which is awaited here. The return stops the background caller from
                        // running the body a second time.
                        await (Task)compareForm._treeGridView.Invoke(new Func<Task>(this.ShowData));
                        return;
                    }
                    // Clearing first means rows from an earlier run or another tracker never mix
                    // with the new ones.
                    compareForm._treeGridView.Nodes.Clear();
                    // Equality comparer used only to keep one source view model per association
                    // when several target rows point at the same source.
                    CompareListWorkflowComparer comparer = new CompareListWorkflowComparer();
                    // Every query below is run while this context is open; the deferred queries
                    // lstSource and lstTarget must be enumerated before the using block ends.
                    using (var context = new SharePointContext(compareForm.DBConnectionString.GetConnectionString()))
                    {
                        var lstDifferent = new List<CompareTargetWorkflowAssociation>();
                        var lstSame = new List<CompareTargetWorkflowAssociation>();

                        // Deferred query for source associations that no target row references,
                        // meaning they are missing on the target. It only reaches the database if
                        // the Missing filter is on.
                        var lstSource = context.SourceListWorkflowAssociations.Where(source => source.TargetedWorkflowAssociations.Count == 0).Distinct();
                        // Deferred query for target associations whose linked source uniqueId
                        // matches no source row. It is shown under the Modified filter.
                        var lstTarget = context.TargetListWorkflowAssociations.Where(targetListWorkflow => !context.SourceListWorkflowAssociations.Select(sourceListWorkflow => sourceListWorkflow.uniqueId).Contains(targetListWorkflow.SourceWorkflowAssociation.uniqueId)).Distinct();
                        // The Flag filter and the non-null source check run in the database.
                        // AsEnumerable moves the following Select into memory, and the ToList
                        // calls below run both queries right away.
                        var differentQuery = context.TargetListWorkflowAssociations.Where(m => m.Flag == "Different" && m.SourceWorkflowAssociation != null).AsEnumerable().Select(m => m);
                        var sameQuery = context.TargetListWorkflowAssociations.Where(m => m.Flag == "Same" && m.SourceWorkflowAssociation != null).AsEnumerable().Select(m => m);
                        lstDifferent = differentQuery.ToList();
                        lstSame = sameQuery.ToList();

                        List<CompareWorkflowAssociationViewModel> lstWorkflowModel = new List<CompareWorkflowAssociationViewModel>();

                        // Each change type the user chose in the tree list view adds its own rows,
                        // so turning off a type simply leaves its models out.
                        if (compareForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Missing))
                        {
                            // Missing models copy only source fields, so Flag and Difference stay
                            // unset and their cells later get no red style and no difference list.
                            foreach (var item in lstSource)
                            {
                                CompareWorkflowAssociationViewModel model = new CompareWorkflowAssociationViewModel();
                                model.ListId = item.ListId;
                                model.ListName = item.ListName;
                                model.ListUniqueId = item.ListUniqueId;
                                model.WorkflowAssociationId = item.WorkflowAssociationId;
                                model.WorkflowAssociationName = item.WorkflowAssociationName;
                                model.WorkflowAssociationUniqueId = item.WorkflowAssociationUniqueId;
                                model.ParentWebUrl = item.ParentWebUrl;
                                model.ImageUrl = item.ImageUrl;
                                model.JobId = item.jobId;
                                lstWorkflowModel.Add(model);
                            }
                        }

                        // For each Different target, the matching source association is added
                        // once, and then the target association is added. Both sides of a
                        // difference therefore appear in the same child row under their own job
                        // columns.
                        if (compareForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Difference))
                        {
                            foreach (var item in lstDifferent)
                            {
                                if (item != null)
                                {
                                    // The query already asks for a non-null source, but the check
                                    // keeps the source copy from dereferencing null on a row
                                    // loaded without one.
                                    if (item.SourceWorkflowAssociation != null)
                                    {
                                        CompareWorkflowAssociationViewModel sourceModel = new CompareWorkflowAssociationViewModel();
                                        sourceModel.ListId = item.SourceWorkflowAssociation.ListId;
                                        sourceModel.ListName = item.SourceWorkflowAssociation.ListName;
                                        sourceModel.ListUniqueId = item.SourceWorkflowAssociation.ListUniqueId;
                                        sourceModel.WorkflowAssociationId = item.SourceWorkflowAssociation.WorkflowAssociationId;
                                        sourceModel.WorkflowAssociationName = item.SourceWorkflowAssociation.WorkflowAssociationName;
                                        sourceModel.WorkflowAssociationUniqueId = item.SourceWorkflowAssociation.WorkflowAssociationUniqueId;
                                        sourceModel.ParentWebUrl = item.SourceWorkflowAssociation.ParentWebUrl;
                                        sourceModel.ImageUrl = item.SourceWorkflowAssociation.ImageUrl;
                                        sourceModel.JobId = item.SourceWorkflowAssociation.jobId;
                                        // Several target rows can share one source association,
                                        // and Missing rows may already hold it. The comparer keeps
                                        // a single source model so its column is not filled twice.
                                        if (!lstWorkflowModel.Contains(sourceModel, comparer))
                                            lstWorkflowModel.Add(sourceModel);
                                    }
                                    // The target model carries Flag and Difference, which later
                                    // choose the red text and fill the details list stored in the
                                    // row's Tag.
                                    CompareWorkflowAssociationViewModel model = new CompareWorkflowAssociationViewModel();
                                    model.ListId = item.ListId;
                                    model.ListName = item.ListName;
                                    model.ListUniqueId = item.ListUniqueId;
                                    model.WorkflowAssociationId = item.WorkflowAssociationId;
                                    model.WorkflowAssociationName = item.WorkflowAssociationName;
                                    model.WorkflowAssociationUniqueId = item.WorkflowAssociationUniqueId;
                                    model.JobId = item.jobId;
                                    model.Flag = item.Flag;
                                    model.Difference = item.Difference;
                                    model.ParentWebUrl = item.ParentWebUrl;
                                    model.ImageUrl = item.ImageUrl;
                                    lstWorkflowModel.Add(model);
                                }
                            }
                        }

                        // Same rows are handled exactly like Different rows; only their Flag value
                        // differs, so they are not coloured red later.
                        if (compareForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Same))
                        {
                            foreach (var item in lstSame)
                            {
                                if (item != null)
                                {
                                    if (item.SourceWorkflowAssociation != null)
                                    {
                                        CompareWorkflowAssociationViewModel sourceModel = new CompareWorkflowAssociationViewModel();
                                        sourceModel.ListId = item.SourceWorkflowAssociation.ListId;
                                        sourceModel.ListName = item.SourceWorkflowAssociation.ListName;
                                        sourceModel.ListUniqueId = item.SourceWorkflowAssociation.ListUniqueId;
                                        sourceModel.WorkflowAssociationId = item.SourceWorkflowAssociation.WorkflowAssociationId;
                                        sourceModel.WorkflowAssociationName = item.SourceWorkflowAssociation.WorkflowAssociationName;
                                        sourceModel.WorkflowAssociationUniqueId = item.SourceWorkflowAssociation.WorkflowAssociationUniqueId;
                                        sourceModel.ParentWebUrl = item.SourceWorkflowAssociation.ParentWebUrl;
                                        sourceModel.ImageUrl = item.SourceWorkflowAssociation.ImageUrl;
                                        sourceModel.JobId = item.SourceWorkflowAssociation.jobId;
                                        if (!lstWorkflowModel.Contains(sourceModel, comparer))
                                            lstWorkflowModel.Add(sourceModel);
                                    }
                                    CompareWorkflowAssociationViewModel model = new CompareWorkflowAssociationViewModel();
                                    model.ListId = item.ListId;
                                    model.ListName = item.ListName;
                                    model.ListUniqueId = item.ListUniqueId;
                                    model.WorkflowAssociationId = item.WorkflowAssociationId;
                                    model.WorkflowAssociationName = item.WorkflowAssociationName;
                                    model.WorkflowAssociationUniqueId = item.WorkflowAssociationUniqueId;
                                    model.JobId = item.jobId;
                                    model.Flag = item.Flag;
                                    model.Difference = item.Difference;
                                    model.ParentWebUrl = item.ParentWebUrl;
                                    model.ImageUrl = item.ImageUrl;
                                    lstWorkflowModel.Add(model);
                                }
                            }
                        }

                        // Modified rows come from lstTarget and add only the target side, without
                        // looking for a source model.
                        if (compareForm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Modified))
                        {
                            foreach (var item in lstTarget)
                            {
                                CompareWorkflowAssociationViewModel model = new CompareWorkflowAssociationViewModel();
                                model.ListId = item.ListId;
                                model.ListName = item.ListName;
                                model.ListUniqueId = item.ListUniqueId;
                                model.WorkflowAssociationId = item.WorkflowAssociationId;
                                model.WorkflowAssociationName = item.WorkflowAssociationName;
                                model.WorkflowAssociationUniqueId = item.WorkflowAssociationUniqueId;
                                model.JobId = item.jobId;
                                model.Flag = item.Flag;
                                model.Difference = item.Difference;
                                model.ParentWebUrl = item.ParentWebUrl;
                                model.ImageUrl = item.ImageUrl;
                                lstWorkflowModel.Add(model);
                            }
                        }

                        // Collects one ListProperty per distinct list that any model refers to.
                        // Each one becomes one parent row in the tree.
                        List<ListProperty> lstProperties = new List<ListProperty>();
                        foreach (CompareWorkflowAssociationViewModel listFormmodel in lstWorkflowModel)
                        {
                            List<ListProperty> properties;
                            // With DifferentAgent the source and target lists are matched by title
                            // and web URL instead of ID.
                            if (compareForm._agentType == AgentType.DifferentAgent)
                            {
                                properties = compareForm.compareDataModelList.Where(lst => lst.Title == listFormmodel.ListName && lst.ParentWebUrl == listFormmodel.ParentWebUrl)
                                    .Select(lst => new ListProperty { Title = lst.Title, Url = lst.ParentWebUrl }).ToList();
                            }
                            else
                            {
                                // Otherwise a list is matched by its ID alone, and only Id is set
                                // on the property.
                                properties = compareForm.compareDataModelList.Where(lst => lst.ID == listFormmodel.ListId)
                                    .Select(lst => new ListProperty { Id = lst.ID }).ToList();
                            }
                            foreach (var lstproperty in properties)
                            {
                                bool exists = false;
                                // Checks for duplicates by hand with the same key that was used
                                // for the lookup, so one list found through several workflows gets
                                // only one parent row.
                                if (compareForm._agentType == AgentType.DifferentAgent)
                                {
                                    // With Scope 3 only the title counts, so lists with the same
                                    // title in different webs share one parent row. For example,
                                    // two lists titled Tasks in different webs produce a single
                                    // property.
                                    if (compareForm._settings[0].Scope == 3)
                                        exists = lstProperties.Where(q => q.Title == lstproperty.Title).Count() > 0;
                                    else
                                        exists = lstProperties.Where(q => q.Title == lstproperty.Title && q.Url == lstproperty.Url).Count() > 0;
                                }
                                else
                                {
                                    exists = lstProperties.Where(q => q.Id == lstproperty.Id).Count() > 0;
                                }
                                if (!exists)
                                    lstProperties.Add(lstproperty);
                            }
                        }

                        // The HashSet relies on ListProperty's own equality. The manual check
                        // above has already removed duplicates by the chosen key.
                        HashSet<ListProperty> uniqueProperties = new HashSet<ListProperty>(lstProperties);

                        // Each unique property yields one parent row, and every list in
                        // compareDataModelList that matches it fills one job column of that row.
                        foreach (var listproperty in uniqueProperties)
                        {
                            TreeGridNode ListNode = null;
                            List<List> matchedLists = new List<List>();
                            // Same matching rules as above: title only for Scope 3, title and web
                            // URL for other DifferentAgent scopes, and ID otherwise.
                            if (compareForm._agentType == AgentType.DifferentAgent)
                            {
                                if (compareForm._settings[0].Scope == 3)
                                    matchedLists = compareForm.compareDataModelList.Where(l => l.Title == listproperty.Title).AsEnumerable().ToList();
                                else
                                    matchedLists = compareForm.compareDataModelList.Where(l => l.Title == listproperty.Title && l.ParentWebUrl == listproperty.Url).AsEnumerable().ToList();
                            }
                            else
                            {
                                matchedLists = compareForm.compareDataModelList.Where(l => l.ID == listproperty.Id).AsEnumerable().ToList();
                            }

                            // Off the UI thread the row is added through the WPF application
                            // dispatcher and awaited, so ListNode is set before it is used below.
                            if (compareForm._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                                {
                                    ListNode = compareForm._treeGridView.Nodes.Add("");
                                }));
                            }
                            else
                            {
                                ListNode = compareForm._treeGridView.Nodes.Add("");
                            }

                            // Each matched list, usually one per job, writes into the same parent
                            // row in the column of its own job.
                            foreach (List list in matchedLists)
                            {
                                // j is the column index. It counts every entry of nodeInfoList,
                                // matched or not, so column j always belongs to the j-th job.
                                int j = 0;
                                foreach (SPTreeNodeInformation item in compareForm.nodeInfoList)
                                {
                                    // A list fills only the column whose node info has its JobId;
                                    // the other columns stay empty.
                                    if (list.JobId == item.JobId)
                                    {
                                        string name = "";
                                        // With Scope 3 the web URL is never part of the name. A
                                        // list in the root web is written without a space before
                                        // the bracket.
                                        if (compareForm._settings[0].Scope == 3)
                                        {
                                            if (list.ParentWebUrl == "/")
                                            {
                                                name = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            }
                                            else
                                            {
                                                name = string.Format("{0} [{1}]", list.RootFolder, list.Title);
                                            }
                                        }
                                        else
                                        {
                                            // Outside Scope 3 the name is prefixed with the web
                                            // URL, except in the root web, where the URL is just
                                            // "/".
                                            if (list.ParentWebUrl == "/")
                                            {
                                                name = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            }
                                            else
                                            {
                                                // For example, ParentWebUrl "/sites/hr", RootFolder
                                                // "Docs" and Title "Documents" give "/sites/hr/Docs
                                                // [Documents]".
                                                name = string.Format("{0}/{1} [{2}]", list.ParentWebUrl, list.RootFolder, list.Title);
                                            }
                                        }
                                        // The image key is the file name of ImageUrl with any
                                        // query string removed. For example,
                                        // "/_layouts/images/itdl.png?rev=5" gives the key
                                        // "itdl.png".
                                        ListNode.Image = compareForm._imageList.Images[Path.GetFileName(list.ImageUrl).Split('?').First()];
                                        DataGridViewCell row = ListNode.Cells[j];
                                        row.Value = name;

                                        // Workflow child rows are built only when the list has a
                                        // ListViews collection.
                                        if (list.ListViews != null)
                                        {
                                            List<string> listInformation = new List<string>();
                                            // Gathers the keys of the workflows that belong to
                                            // this list: the association name for DifferentAgent,
                                            // matched the same way lists were, and otherwise the
                                            // association ID.
                                            foreach (CompareWorkflowAssociationViewModel res in lstWorkflowModel)
                                            {
                                                if (compareForm._agentType == AgentType.DifferentAgent)
                                                {
                                                    if (compareForm._settings[0].Scope == 3)
                                                    {
                                                        if (res.ListName == list.Title)
                                                            listInformation.Add(res.WorkflowAssociationName);
                                                    }
                                                    else
                                                    {
                                                        if (res.ParentWebUrl == list.ParentWebUrl && res.ListName == list.Title)
                                                            listInformation.Add(res.WorkflowAssociationName);
                                                    }
                                                }
                                                else
                                                {
                                                    // Same-agent models are tied to the list by ListId,
                                                    // and the key kept is WorkflowAssociationId.
                                                    if (res.ListId == list.ID)
                                                        listInformation.Add(res.WorkflowAssociationId);
                                                }
                                            }
                                            // The HashSet drops repeated keys, so a workflow found
                                            // on both source and target yields one child row.
                                            HashSet<string> uniqueList = new HashSet<string>(listInformation);

                                            foreach (var listUserCustomAction in uniqueList)
                                            {
                                                List<ComparisonDetails> listDetails = new List<ComparisonDetails>();
                                                // Child rows are added only while handling the first
                                                // matched list. Each child row already fills the
                                                // columns of every job itself, so a later matched
                                                // list must not add a second copy.
                                                if (list == matchedLists[0])
                                                {
                                                    int i = 0;
                                                    List<CompareWorkflowAssociationViewModel> lstWorkflowRow = new List<CompareWorkflowAssociationViewModel>();
                                                    // Collects every model, from any job, that
                                                    // represents this workflow under this list, using
                                                    // the same key rules as above.
                                                    if (compareForm._agentType == AgentType.DifferentAgent)
                                                    {
                                                        if (compareForm._settings[0].Scope == 3)
                                                        {
                                                            lstWorkflowRow = lstWorkflowModel.Where(q => q.ListName == list.Title && q.WorkflowAssociationName == listUserCustomAction).ToList();
                                                        }
                                                        else
                                                        {
                                                            lstWorkflowRow = lstWorkflowModel.Where(q => q.ParentWebUrl == list.ParentWebUrl && q.ListName == list.Title && q.WorkflowAssociationName == listUserCustomAction).ToList();
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Same-agent rows are chosen by
                                                        // WorkflowAssociationId alone, without a ListId
                                                        // test.
                                                        lstWorkflowRow = lstWorkflowModel.Where(q => q.WorkflowAssociationId == listUserCustomAction).ToList();
                                                    }
                                                    // When no model matches the key, no child row is
                                                    // added.
                                                    if (lstWorkflowRow.Count > 0)
                                                    {
                                                        TreeGridNode listWorkflowrow = null;
                                                        // Same dispatcher marshalling as for the parent row,
                                                        // so listWorkflowrow is set before its cells are
                                                        // written.
                                                        if (compareForm._treeGridView.InvokeRequired)
                                                        {
                                                            await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                                                            {
                                                                listWorkflowrow = ListNode.Nodes.Add("");
                                                            }));
                                                        }
                                                        else
                                                        {
                                                            listWorkflowrow = ListNode.Nodes.Add("");
                                                        }
                                                        // i is the column index of the child row and moves
                                                        // on once per node info, so each workflow model
                                                        // lands in the column of its own job.
                                                        foreach (SPTreeNodeInformation tracking in compareForm.nodeInfoList)
                                                        {
                                                            foreach (var workflow in lstWorkflowRow)
                                                            {
                                                                if (workflow.JobId == tracking.JobId)
                                                                {
                                                                    ComparisonDetails details = new ComparisonDetails();
                                                                    details.Type = SPTreeNodeType.ListWorkflowAssociation;
                                                                    details.UniqueId = workflow.WorkflowAssociationUniqueId;
                                                                    details.JobId = workflow.JobId;
                                                                    // Difference holds a comma-separated list that is
                                                                    // split into separate entries. For example,
                                                                    // "Name,Enabled" gives two entries; a null
                                                                    // Difference leaves the list unset.
                                                                    if (workflow.Difference != null)
                                                                        details.differences = workflow.Difference.Split(',').ToList();
                                                                    listDetails.Add(details);
                                                                    var value = workflow.WorkflowAssociationName;
                                                                    DataGridViewCell cell = listWorkflowrow.Cells[i];
                                                                    // The image is set every time a workflow cell is
                                                                    // filled; all workflow rows use the same
                                                                    // workflow.png key.
                                                                    listWorkflowrow.Image = compareForm._imageList.Images["workflow.png"];
                                                                    cell.Value = value;
                                                                    // Any model flagged Different turns the whole child
                                                                    // row red, even if other columns hold Same models.
                                                                    if (workflow.Flag == "Different")
                                                                    {
                                                                        listWorkflowrow.DefaultCellStyle.ForeColor = Color.Red;
                                                                    }
                                                                }
                                                            }
                                                            // The cell icon is shown only when this job's column
                                                            // got a workflow name, so empty job columns have no
                                                            // icon.
                                                            TreeGridCell listDetails1 = listWorkflowrow.Cells[i] as TreeGridCell;
                                                            if (!(listDetails1.Value == null || listDetails1.Value.ToString() == ""))
                                                            { listDetails1.ImageVisible = true; }
                                                            else { listDetails1.ImageVisible = false; }
                                                            i++;
                                                        }
                                                        // The details are sorted by JobId and stored in Tag
                                                        // so that code reading the row later gets one entry
                                                        // per filled column in job order.
                                                        listDetails = listDetails.OrderBy(m => m.JobId).ToList();
                                                        listWorkflowrow.Tag = listDetails;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    // Runs for every node info entry, matched or not, so each
                                    // column of the parent row gets its icon visibility set; an
                                    // empty name hides the icon.
                                    TreeGridCell value1 = ListNode.Cells[j] as TreeGridCell;
                                    if (!(value1.Value == null || value1.Value.ToString() == ""))
                                    { value1.ImageVisible = true; }
                                    else { value1.ImageVisible = false; }
                                    // j moves to the next job column even when this node info did
                                    // not match the list.
                                    j++;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception, including one from the database or from a missing image key,
                    // is logged and not rethrown, so the tree can be left with only some of its
                    // rows.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareForm", "ShowData(ListForms)", ex);
                }
            }
        }
    }
}
