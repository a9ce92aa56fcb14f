/*
 * Rebuilds the comparison tree grid for list views from the compare database, one parent row per
 * list and one child row per view, with a cell for each job column. ShowData first moves itself
 * onto the grid's UI thread. It then reads unmatched, different and same list views, and turns
 * those allowed by the selected track-changes filters into view models. Next it groups the lists
 * those models belong to, by parent web URL and title (title only in scope 3) for a different
 * agent, or by list ID otherwise. For each group it adds a list node whose cells hold the list
 * titles and a child row per distinct view, tagged with ComparisonDetails sorted by job.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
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
        #region Comparer
        #region ITracker
        internal partial class CompareTrackerListViewTracker : ITracker, IDisposable
        {
            public async System.Threading.Tasks.Task ShowData()
            {
                try
                {
                    if (_form._treeGridView.InvokeRequired)
                    {
                        // Invoke returns the Task that ShowData produces on the UI thread, boxed
                        // as object, so it is cast back and awaited; the caller then finishes only
                        // when the UI-thread run is done, and the return keeps this thread from
                        // filling the grid a second time.
                        await (System.Threading.Tasks.Task)_form._treeGridView.Invoke(new Func<System.Threading.Tasks.Task>(this.ShowData));
                        return;
                    }
                    
                    #region ListViews
                    // Only used to skip source-side models that are already in the list, so a
                    // source view that several target views point to is added once.
                    CompareListViewViewComparer comparer = new CompareListViewViewComparer();
                    // Clearing first means each call replaces the tree instead of appending to it;
                    // if a later step throws, the grid is left with whatever was added before the
                    // failure.
                    _form._treeGridView.Nodes.Clear();
                    // The two unmatched queries are enumerated later in the foreach loops, so
                    // every use of them must stay inside this using block, before the context is
                    // disposed.
                    using (var context = new SharePointContext(_form.DBConnectionString.GetConnectionString()))
                    {
                        List<CompareTargetListView> targetAfter = new List<CompareTargetListView>();
                        List<CompareTargetListView> targetBefore = new List<CompareTargetListView>();
                        // Source views with no targeted counterpart; these feed the AfterOnly
                        // filter.
                        var listunMatchedAfter = context.SourceListViews.Where(source => source.TargetedListViews.Count == 0).Distinct();
                        // Target views whose source view's uniqueId does not appear among the
                        // uniqueIds of the source list views; these feed the BeforeOnly filter.
                        var listunMatchedBefore = context.TargetListViews.Where(targetListView => !(context.SourceListViews.Select(sourceListView => sourceListView.uniqueId)).Contains(targetListView.SourceListView.uniqueId)).Distinct();
                        // The Flag values are compared as the literal strings "Different" and
                        // "Same", so any other flag value falls into neither list. AsEnumerable
                        // moves the projection to in-memory LINQ, and ToList below reads the rows
                        // while the context is still open.
                        var listAfter = context.TargetListViews.Where(m => m.Flag == "Different" && m.SourceListView != null).AsEnumerable().Select(m => m);
                        var listBefore = context.TargetListViews.Where(m => m.Flag == "Same" && m.SourceListView != null).AsEnumerable().Select(m => m);
                        targetAfter = listAfter.ToList();
                        targetBefore = listBefore.ToList();
                        
                        //Comparing the lists
                        List<CompareListViewViewModel> modellistView = new List<CompareListViewViewModel>();
                        // Each selected filter adds its own models independently, in the order
                        // AfterOnly, Different, Same, BeforeOnly. The order matters because the
                        // comparer check only looks at models added earlier.
                        if (_form._treelistView._trackChangesType.Contains(ShowTrackChangesType.AfterOnly))
                        {
                            foreach (CompareSourceListView m in listunMatchedAfter)
                            {
                                // Models built from source views get no Flag or Difference, so
                                // their rows are never coloured red and carry no differences list.
                                CompareListViewViewModel model = new CompareListViewViewModel();
                                model.ListId = m.ListId;
                                model.ListName = m.ListName;
                                model.ListUniqueId = m.ListUniqueId;
                                model.ListViewId = m.ListViewId;
                                model.ListViewUrl = m.ListViewUrl;
                                model.ListViewUniqueId = m.ListViewUniqueId;
                                model.ParentWebUrl = m.ParentWebUrl;
                                model.ImageUrl = m.ImageUrl;
                                model.JobId = m.jobId;
                                modellistView.Add(model);
                            }
                        }

                        // For every flagged target view, two models are added: one for its source
                        // view, unless the comparer already holds it, and one for the target view
                        // itself. The target model is always added, even when the source is
                        // skipped.
                        if (_form._treelistView._trackChangesType.Contains(ShowTrackChangesType.Different))
                        {
                            foreach (CompareTargetListView m in targetAfter)
                            {
                                if (m != null)
                                {
                                    // Skipping the source model here still lets the target model
                                    // below be added, so a target with no source view only shows
                                    // its own side.
                                    if (m.SourceListView != null)
                                    {
                                        CompareListViewViewModel model = new CompareListViewViewModel();
                                        model.ListId = m.SourceListView.ListId;
                                        model.ListName = m.SourceListView.ListName;
                                        model.ListUniqueId = m.SourceListView.ListUniqueId;
                                        model.ListViewId = m.SourceListView.ListViewId;
                                        model.ListViewUrl = m.SourceListView.ListViewUrl;
                                        model.ListViewUniqueId = m.SourceListView.ListViewUniqueId;
                                        model.ParentWebUrl = m.SourceListView.ParentWebUrl;
                                        model.ImageUrl = m.SourceListView.ImageUrl;
                                        model.JobId = m.SourceListView.jobId;

                                        if (!modellistView.Contains(model, comparer))
                                        {
                                            modellistView.Add(model);
                                        }
                                    }
                                    // The target-side model carries Flag and Difference, which
                                    // later colour the row and fill ComparisonDetails.differences.
                                    CompareListViewViewModel containsListView = new CompareListViewViewModel();
                                    containsListView.ListId = m.ListId;
                                    containsListView.ListName = m.ListName;
                                    containsListView.ListUniqueId = m.ListUniqueId;
                                    containsListView.ListViewId = m.ListViewId;
                                    containsListView.ListViewUrl = m.ListViewUrl;
                                    containsListView.ListViewUniqueId = m.ListViewUniqueId;
                                    containsListView.JobId = m.jobId;
                                    containsListView.Flag = m.Flag;
                                    containsListView.Difference = m.Difference;
                                    containsListView.ParentWebUrl = m.ParentWebUrl;
                                    containsListView.ImageUrl = m.ImageUrl;
                                    modellistView.Add(containsListView);
                                }
                            }
                        }

                        // Same pairing as the Different branch, applied to target views flagged
                        // "Same".
                        if (_form._treelistView._trackChangesType.Contains(ShowTrackChangesType.Same))
                        {
                            foreach (CompareTargetListView m in targetBefore)
                            {
                                if (m != null)
                                {
                                    if (m.SourceListView != null)
                                    {
                                        CompareListViewViewModel model = new CompareListViewViewModel();
                                        model.ListId = m.SourceListView.ListId;
                                        model.ListName = m.SourceListView.ListName;
                                        model.ListUniqueId = m.SourceListView.ListUniqueId;
                                        model.ListViewId = m.SourceListView.ListViewId;
                                        model.ListViewUrl = m.SourceListView.ListViewUrl;
                                        model.ListViewUniqueId = m.SourceListView.ListViewUniqueId;
                                        model.ParentWebUrl = m.SourceListView.ParentWebUrl;
                                        model.ImageUrl = m.SourceListView.ImageUrl;
                                        model.JobId = m.SourceListView.jobId;
                                        
                                        if (!modellistView.Contains(model, comparer))
                                        {
                                            modellistView.Add(model);
                                        }
                                    }
                                    CompareListViewViewModel containsListView = new CompareListViewViewModel();
                                    containsListView.ListId = m.ListId;
                                    containsListView.ListName = m.ListName;
                                    containsListView.ListUniqueId = m.ListUniqueId;
                                    containsListView.ListViewId = m.ListViewId;
                                    containsListView.ListViewUrl = m.ListViewUrl;
                                    containsListView.ListViewUniqueId = m.ListViewUniqueId;
                                    containsListView.JobId = m.jobId;
                                    containsListView.Flag = m.Flag;
                                    containsListView.Difference = m.Difference;
                                    containsListView.ParentWebUrl = m.ParentWebUrl;
                                    containsListView.ImageUrl = m.ImageUrl;
                                    modellistView.Add(containsListView);
                                }
                            }
                        }

                        // Only target-side models are added here, because these target views have
                        // no source view that appears among the source list views.
                        if (_form._treelistView._trackChangesType.Contains(ShowTrackChangesType.BeforeOnly))
                        {
                            foreach (CompareTargetListView m in listunMatchedBefore)
                            {
                                CompareListViewViewModel containsListView = new CompareListViewViewModel();
                                containsListView.ListId = m.ListId;
                                containsListView.ListName = m.ListName;
                                containsListView.ListUniqueId = m.ListUniqueId;
                                containsListView.ListViewId = m.ListViewId;
                                containsListView.ListViewUrl = m.ListViewUrl;
                                containsListView.ListViewUniqueId = m.ListViewUniqueId;
                                containsListView.JobId = m.jobId;
                                containsListView.Flag = m.Flag;
                                containsListView.Difference = m.Difference;
                                containsListView.ParentWebUrl = m.ParentWebUrl;
                                containsListView.ImageUrl = m.ImageUrl;
                                modellistView.Add(containsListView);
                            }
                        }
                        // Collects one key per list group. The key fields depend on the agent
                        // type: Title and Url for a different agent, Id otherwise.
                        List<ListProperty> methods = new List<ListProperty>();
                        
                        foreach (CompareListViewViewModel listFormmodel in modellistView)
                        {
                            List<ListProperty> filteredList = new List<ListProperty>();
                            // For a different agent, lists are matched to models by parent web URL
                            // and list name rather than by ID. Each matching list adds a key, so
                            // one model can produce several keys, and duplicates are removed
                            // below.
                            if (_form._agentType == AgentType.DifferentAgent)
                            {
                                filteredList = _form.compareDataModelList
                            .Where(lst => lst.ParentWebUrl == listFormmodel.ParentWebUrl && lst.Title == listFormmodel.ListName)
                            .Select(lst => new ListProperty()
                            {
                                Title = lst.Title,
                                Url = lst.ParentWebUrl
                            }).ToList();
                            }
                            else
                            {
                                filteredList = _form.compareDataModelList
                                .Where(lst => lst.ID == listFormmodel.ListId)
                            .Select(lst => new ListProperty()
                            {
                                Id = lst.ID
                            }).ToList();
                            }
                            // A key is added only if no earlier key matches it on the same fields
                            // used for grouping, so each group appears once in methods.
                            foreach (var lstproperty in filteredList)
                            {
                                bool Exist = false;
                                if (_form._agentType == AgentType.DifferentAgent)
                                {
                                    // In scope 3, lists are grouped by title alone, as the load
                                    // matches them. In other scopes the parent web URL must match
                                    // too.
                                    if (_form._settings[0].Scope == 3)
                                    {
                                        Exist = methods.Where(m => m.Title == lstproperty.Title).Count() > 0;
                                    }
                                    else
                                    {
                                        Exist = methods.Where(m => m.Url == lstproperty.Url && m.Title == lstproperty.Title).Count() > 0;
                                    }
                                }
                                else
                                {
                                    Exist = methods.Where(m => m.Id == lstproperty.Id).Count() > 0;
                                }
                                if (!Exist)
                                {
                                    methods.Add(lstproperty);
                                }
                            }
                        }

                        // Each key becomes one top-level node, built from all lists that share the
                        // key.
                        HashSet<ListProperty> hList = new HashSet<ListProperty>(methods);
                        foreach (var listproperty in hList)
                        {
                            // treeList gathers every list in the group, by title alone in scope 3,
                            // by URL and title for a different agent in other scopes, or by ID.
                            // Its first entry is used later to decide where view rows are created.
                            var treeList = new List<List>();
                            if (_form._agentType == AgentType.DifferentAgent)
                            {
                                if (_form._settings[0].Scope == 3)
                                {
                                    treeList = _form.compareDataModelList.Where(m => m.Title == listproperty.Title).AsEnumerable().ToList();
                                }
                                else
                                {
                                    treeList = _form.compareDataModelList.Where(m => m.ParentWebUrl == listproperty.Url && m.Title == listproperty.Title).AsEnumerable().ToList();
                                }

                            }
                            else
                            {
                                treeList = _form.compareDataModelList.Where(m => m.ID == listproperty.Id).AsEnumerable().ToList();
                            }
                            TreeGridNode ListNode = null;
                            // Adding the node through the dispatcher and awaiting the operation
                            // makes sure ListNode is assigned before its cells are written below.
                            if (_form._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)delegate
                                {
                                    ListNode = _form._treeGridView.Nodes.Add(""); //Set TreeNode for additional rows
                                });
                            }
                            else
                            {
                                ListNode = _form._treeGridView.Nodes.Add(""); //Set TreeNode for additional rows
                            }
                            
                            // j restarts at 0 for each list and advances once per job column, so
                            // cell j always belongs to the j-th entry of nodeInfoList.
                            foreach (var list in treeList)
                            {
                                int j = 0;
                                foreach (SPTreeNodeInformation column in _form.nodeInfoList)
                                {
                                    // Only the column whose JobId equals the list's job gets this
                                    // list's title; the other cells in the row are left for other
                                    // lists in the group.
                                    if (list.JobId == column.JobId)
                                    {
                                        string cell_Title = "";
                                        // Title format example: with RootFolder "Docs" and Title
                                        // "Documents", a root web ("/") gives "Docs[Documents]".
                                        // Scope 3 gives "Docs [Documents]" for any other web.
                                        // Other scopes with parent "/sites/a" give "/sites/a/Docs
                                        // [Documents]".
                                        if (_form._settings[0].Scope == 3)
                                        {
                                            if (list.ParentWebUrl == "/")
                                            {
                                                cell_Title = $"{list.RootFolder}[{list.Title}]";
                                            }
                                            else
                                            {
                                                cell_Title = $"{list.RootFolder} [{list.Title}]";
                                            }
                                        }
                                        else
                                        {
                                            if (list.ParentWebUrl == "/")
                                            {
                                                cell_Title = $"{list.RootFolder}[{list.Title}]";
                                            }
                                            else
                                            {
                                                cell_Title = $"{list.ParentWebUrl}/{list.RootFolder} [{list.Title}]";
                                            }
                                        }

                                        // The image key is the file name of ImageUrl with any
                                        // query string removed, e.g. "/img/list.png?v=2" becomes
                                        // "list.png".
                                        ListNode.Image = _form._imageList.Images[Path.GetFileName(list.ImageUrl).Split('?')[0]];
                                        // The tooltip shows SiteUrl + "/" + RootFolder of the
                                        // first list with this list's ID.
                                        var tret = _form.compareDataModelList.Where(m => m.ID == list.ID).Select(m => new { Url = m.SiteUrl + "/" + m.RootFolder }).FirstOrDefault();
                                        var listCell = ListNode.Cells[j];
                                        listCell.Value = cell_Title;
                                        listCell.ToolTipText = tret.Url;
                                        // View rows are only considered when the list has a
                                        // ListViews collection. The rows themselves come from
                                        // modellistView, not from that collection.
                                        if (list.ListViews != null)
                                        {
                                            List<string> listViewsMethodList = new List<string>();
                                            // Gathers the keys of the views that belong to this
                                            // list: ListViewUrl for a different agent, matched by
                                            // list name (and parent web outside scope 3), or
                                            // ListViewId matched by ListId otherwise. The HashSet
                                            // then leaves one entry per distinct view.
                                            foreach (CompareListViewViewModel CompareListViewViewModel in modellistView)
                                            {
                                                if (_form._agentType == AgentType.DifferentAgent)
                                                {
                                                    if (_form._settings[0].Scope == 3)
                                                    {
                                                        if (CompareListViewViewModel.ListName == list.Title)
                                                        {
                                                            listViewsMethodList.Add(CompareListViewViewModel.ListViewUrl);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (CompareListViewViewModel.ParentWebUrl == list.ParentWebUrl && CompareListViewViewModel.ListName == list.Title)
                                                        {
                                                            listViewsMethodList.Add(CompareListViewViewModel.ListViewUrl);
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    if (CompareListViewViewModel.ListId == list.ID)
                                                    {
                                                        listViewsMethodList.Add(CompareListViewViewModel.ListViewId);
                                                    }
                                                }
                                            }
                                            var myHashSet = new HashSet<string>(listViewsMethodList);
                                            foreach (var listUserCustomAction in myHashSet)
                                            {
                                                List<ComparisonDetails> objDetails = new List<ComparisonDetails>();
                                                int rowCount = 0;
                                                var unionListViews = new List<CompareListViewViewModel>();
                                                // Child rows are built only while handling the first
                                                // list of the group. unionListViews spans every job,
                                                // so one row already holds all jobs' copies of the
                                                // view, and repeating this for the other lists would
                                                // add duplicate rows.
                                                if (list == treeList[0])
                                                {
                                                    if (_form._agentType == AgentType.DifferentAgent)
                                                    {
                                                        if (_form._settings[0].Scope == 3)
                                                        {
                                                            unionListViews = modellistView.Where(m => m.ListName == list.Title && m.ListViewUrl == listUserCustomAction).ToList();
                                                        }
                                                        else
                                                        {
                                                            unionListViews = modellistView.Where(m => m.ListName == list.Title && m.ListViewUrl == listUserCustomAction && m.ParentWebUrl == list.ParentWebUrl).ToList();
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Without a different agent, views are tied to the
                                                        // list by name and ListViewId, so the same view ID
                                                        // under another list name stays on a separate row.
                                                        unionListViews = modellistView.Where(m => m.ListName == list.Title && m.ListViewId == listUserCustomAction).ToList();
                                                    }
                                                    // If no model matches, no child row is created for
                                                    // this view key.
                                                    if (unionListViews.Count > 0)
                                                    {
                                                        // The dispatcher path is awaited for the same reason
                                                        // as the list node: listViewrow must exist before
                                                        // its cells are filled.
                                                        TreeGridNode listViewrow = null;
                                                        if (_form._treeGridView.InvokeRequired)
                                                        {
                                                            await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)delegate
                                                            {
                                                                listViewrow = ListNode.Nodes.Add("");//Set TreeNode for additional rows
                                                            });
                                                        }
                                                        else
                                                        {
                                                            listViewrow = ListNode.Nodes.Add("");//Set TreeNode for additional rows
                                                        }
                                                        // rowCount is the cell index for the current job
                                                        // column. Each column's cell is filled from
                                                        // whichever model shares its JobId and stays empty
                                                        // when no job matches.
                                                        foreach (SPTreeNodeInformation column2 in _form.nodeInfoList)
                                                        {
                                                            foreach (CompareListViewViewModel listViewItem in unionListViews)
                                                            {
                                                                if (listViewItem.JobId == column2.JobId)
                                                                {
                                                                    ComparisonDetails details = new ComparisonDetails();
                                                                    details.Type = SPTreeNodeType.View;
                                                                    details.UniqueId = listViewItem.ListViewUniqueId;
                                                                    details.JobId = listViewItem.JobId;
                                                                    if (listViewItem.Difference != null)
                                                                    {
                                                                        // Difference is a comma-separated string, stored as
                                                                        // a list of entries; a null Difference, as on
                                                                        // source-side models, leaves differences unset.
                                                                        details.differences = listViewItem.Difference.Split(',').ToList();
                                                                    }
                                                                    objDetails.Add(details);
                                                                    string cell_Url = listViewItem.ListViewUrl;
                                                                    var cell_ForViewsCustomAction = listViewrow.Cells[rowCount];
                                                                    listViewrow.Image=_form._imageList.Images["view.png"];
                                                                    cell_ForViewsCustomAction.Value = cell_Url;
                                                                    // One "Different" entry in any job column turns the
                                                                    // whole row's text red; nothing resets it for other
                                                                    // columns.
                                                                    if (listViewItem.Flag == "Different")
                                                                    {
                                                                        listViewrow.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                                    }
                                                                }
                                                            }
                                                            // The cell icon is shown only when the cell has
                                                            // non-empty text, so job columns without this view
                                                            // show a blank cell.
                                                            var cell = listViewrow.Cells[rowCount] as TreeGridCell;
                                                            if (cell.Value != null && cell.Value.ToString() != "")
                                                            {
                                                                cell.ImageVisible = true;
                                                            }
                                                            else
                                                            {
                                                                cell.ImageVisible = false;
                                                            }
                                                            rowCount++;
                                                        }
                                                        // Details from every job are sorted by JobId and
                                                        // attached to the row's Tag, so whatever reads the
                                                        // row gets them in job order regardless of column
                                                        // order.
                                                        objDetails = objDetails.OrderBy(m => m.JobId).ToList();
                                                        listViewrow.Tag = objDetails;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    // This runs for every column and every list in the group, so a
                                    // cell filled by an earlier list is checked again. The icon
                                    // ends up visible only where some list wrote a title.
                                    var cellValue = ListNode.Cells[j] as TreeGridCell;
                                    if (cellValue.Value != null && cellValue.Value.ToString() != "")
                                    {
                                        cellValue.ImageVisible = true;
                                    }
                                    else
                                    {
                                        cellValue.ImageVisible = false;
                                    }
                                    j++;
                                }
                            }
                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    // Any exception, including one thrown partway through filling the grid, is
                    // logged under the "ShowData(ListForms)" label and swallowed, so the caller's
                    // awaited task completes normally.
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareForm", "ShowData(ListForms)", ex);
                }
            }
        }

        #endregion
        #endregion
    }
}
