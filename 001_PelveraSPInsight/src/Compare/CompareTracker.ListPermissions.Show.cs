/*
 * Builds the list-permission comparison tree from the stored comparison results and fills the
 * form's tree grid with one row per list and a child row per permission, with one column for each
 * job in the form's node list. ShowData reads source-only, changed, same and target-only
 * permission records from a SharePointContext and turns the kinds selected in the tree list view
 * into flat view models. It then matches those models to the lists in the form's
 * compareDataModelList, by ID or by title and parent web URL depending on the agent type. Last, it
 * writes cells, images, colours and per-job ComparisonDetails tags into the grid. It relies on
 * form state set elsewhere: _settings[0].Scope, _agentType, nodeInfoList, compareDataModelList,
 * compareDataModelWebs and _imageList.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;
using List = Pelvera.SPInsight.Core.Models.DataModels.List;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker:IDisposable
    {
         internal partial class ListPermissionTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Rebuilds the whole grid on each call. As async void, callers cannot await it or see
            /// its exceptions, and the catch below logs any error instead.
            /// </summary>
            public async void ShowData()
            {
                // A _settings[0].Scope of this value switches list matching and naming from title
                // plus web URL to title alone.
                const int SiteCollectionScope = 3;
                // These locals are reused on every loop pass below, and each pass assigns a fresh
                // view model to one of them before adding it.
                CompareListPermissionViewModel listpermission2;
                CompareListPermissionViewModel listpermission3;
                CompareListPermissionViewModel listpermission4;
                CompareListPermissionViewModel listpermissiondifference;
                CompareListPermissionViewModel compareListPermissionViewModel;
                CompareListPermissionViewModel compareTargetListPermission;

                try
                {
                    // Off the UI thread, the call is queued on the grid's thread and this run
                    // stops, so the queued call starts again from the top.
                    if (this._form._treeGridView.InvokeRequired)
                    {
                        this._form._treeGridView.BeginInvoke(new Action(this.ShowData));
                        return;
                    }
                    // Clearing first keeps repeated calls from stacking a second copy of the rows.
                    this._form._treeGridView.Nodes.Clear();
                    // This comparer decides when a source-side model is already in the list, so
                    // that a source shared by several target records is added only once.
                    CompareListPermissionComparer listPermissionComparer = new CompareListPermissionComparer();
                    // The context is opened per call on the form's connection string and disposed
                    // in the finally block, even when building fails.
                    SharePointContext context = new SharePointContext(this._form.DBConnectionString.GetConnectionString());
                    try
                    {
                        // These empty lists are replaced by the materialised queries further down.
                        List<CompareTargetListPermission> differentPermissions = new List<CompareTargetListPermission>();
                        List<CompareTargetListPermission> samePermissions = new List<CompareTargetListPermission>();
                        // A source permission with no linked target permissions counts as
                        // source-only.
                        IQueryable<CompareSourceListPermission> sourceOnlyPermissions = context.SourceListPermissions.Where<CompareSourceListPermission>(source => source.TargetedListPermissions.Count == 0).Distinct<CompareSourceListPermission>();
                        // A target permission counts as target-only when the uniqueId of its
                        // linked source appears nowhere among the source permissions.
                        IQueryable<CompareTargetListPermission> targetOnlyPermissions = context.TargetListPermissions.Where<CompareTargetListPermission>(targetListPermission => !context.SourceListPermissions.Select<CompareSourceListPermission, int>(sourceListPermission => sourceListPermission.uniqueId).Contains<int>(targetListPermission.SourceListPermission.uniqueId)).Distinct<CompareTargetListPermission>();
                        // The Flag and null-source filters run in the query, and AsEnumerable
                        // moves only the rows they keep into memory.
                        IEnumerable<CompareTargetListPermission> differentQuery = context.TargetListPermissions.Where<CompareTargetListPermission>(m => m.Flag == "Different" && m.SourceListPermission != null).AsEnumerable<CompareTargetListPermission>().Select<CompareTargetListPermission, CompareTargetListPermission>(m => m);
                        IEnumerable<CompareTargetListPermission> sameQuery = context.TargetListPermissions.Where<CompareTargetListPermission>(m => m.Flag == "Same" && m.SourceListPermission != null).AsEnumerable<CompareTargetListPermission>().Select<CompareTargetListPermission, CompareTargetListPermission>(m => m);
                        // ToList runs both queries here, so the loops below work on loaded rows.
                        differentPermissions = differentQuery.ToList<CompareTargetListPermission>();
                        samePermissions = sameQuery.ToList<CompareTargetListPermission>();
                        List<CompareListPermissionViewModel> permissionViewModels = new List<CompareListPermissionViewModel>();
                        // Each block runs only when its kind is selected, and the blocks add in a
                        // fixed order: source-only, changed, same, then target-only.
                        if (this._form._treelistView._trackChangesType.Contains(ShowTrackChangesType.SourceOnly))
                        {
                            // Source-only models leave Flag and Difference unset, so later these
                            // rows get no red colour and no difference list.
                            foreach (CompareSourceListPermission current in sourceOnlyPermissions)
                            {
                                listpermission2 = new CompareListPermissionViewModel();
                                listpermission2.ListId = current.ListId;
                                listpermission2.ListName = current.ListName;
                                listpermission2.ListUniqueId = current.ListUniqueId;
                                listpermission2.ListPermissionId = current.ListPermissionId;
                                listpermission2.ListPermissionName = current.ListPermissionName;
                                listpermission2.ListPermissionUniqueId = current.ListPermissionUniqueId;
                                listpermission2.ParentWebUrl = current.ParentWebUrl;
                                listpermission2.ImageUrl = current.ImageUrl;
                                listpermission2.JobId = current.jobId;
                                permissionViewModels.Add(listpermission2);
                            }
                        }
                        // For each changed record, the source side is added once and the target
                        // side is always added, so both sides appear in their jobs' columns.
                        if (this._form._treelistView._trackChangesType.Contains(ShowTrackChangesType.Changed))
                        {
                            foreach (CompareTargetListPermission current in differentPermissions)
                            {
                                // These null checks skip records that have no loaded source
                                // object. The target-side model is still added when only the
                                // source is missing.
                                if ((CompareTargetListPermission) null != current)
                                {
                                    if ((CompareSourceListPermission) null != current.SourceListPermission)
                                    {
                                        listpermission3 = new CompareListPermissionViewModel();
                                        listpermission3.ListId = current.SourceListPermission.ListId;
                                        listpermission3.ListName = current.SourceListPermission.ListName;
                                        listpermission3.ListUniqueId = current.SourceListPermission.ListUniqueId;
                                        listpermission3.ListPermissionId = current.SourceListPermission.ListPermissionId;
                                        listpermission3.ListPermissionName = current.SourceListPermission.ListPermissionName;
                                        listpermission3.ListPermissionUniqueId = current.SourceListPermission.ListPermissionUniqueId;
                                        listpermission3.ParentWebUrl = current.SourceListPermission.ParentWebUrl;
                                        listpermission3.ImageUrl = current.SourceListPermission.ImageUrl;
                                        listpermission3.JobId = current.SourceListPermission.jobId;
                                        // The Contains check uses listPermissionComparer, so a
                                        // second target record pointing at the same source adds no
                                        // duplicate source model.
                                        if (!permissionViewModels.Contains<CompareListPermissionViewModel>(listpermission3, (IEqualityComparer<CompareListPermissionViewModel>) listPermissionComparer))
                                            permissionViewModels.Add(listpermission3);
                                    }
                                    // The target-side model carries Flag and Difference, and these
                                    // later set the red colour and the difference list.
                                    listpermissiondifference = new CompareListPermissionViewModel();
                                    listpermissiondifference.ListId = current.ListId;
                                    listpermissiondifference.ListName = current.ListName;
                                    listpermissiondifference.ListUniqueId = current.ListUniqueId;
                                    listpermissiondifference.ListPermissionId = current.ListPermissionId;
                                    listpermissiondifference.ListPermissionName = current.ListPermissionName;
                                    listpermissiondifference.ListPermissionUniqueId = current.ListPermissionUniqueId;
                                    listpermissiondifference.JobId = current.jobId;
                                    listpermissiondifference.Flag = current.Flag;
                                    listpermissiondifference.Difference = current.Difference;
                                    listpermissiondifference.ParentWebUrl = current.ParentWebUrl;
                                    listpermissiondifference.ImageUrl = current.ImageUrl;
                                    permissionViewModels.Add(listpermissiondifference);
                                }
                            }
                        }
                        // Same records are handled exactly like changed ones: a deduplicated
                        // source model plus a target model with its Flag.
                        if (this._form._treelistView._trackChangesType.Contains(ShowTrackChangesType.Same))
                        {
                            foreach (CompareTargetListPermission current in samePermissions)
                            {
                                if ((CompareTargetListPermission) null != current)
                                {
                                    if ((CompareSourceListPermission) null != current.SourceListPermission)
                                    {
                                        listpermission4 = new CompareListPermissionViewModel();
                                        listpermission4.ListId = current.SourceListPermission.ListId;
                                        listpermission4.ListName = current.SourceListPermission.ListName;
                                        listpermission4.ListUniqueId = current.SourceListPermission.ListUniqueId;
                                        listpermission4.ListPermissionId = current.SourceListPermission.ListPermissionId;
                                        listpermission4.ListPermissionName = current.SourceListPermission.ListPermissionName;
                                        listpermission4.ListPermissionUniqueId = current.SourceListPermission.ListPermissionUniqueId;
                                        listpermission4.ParentWebUrl = current.SourceListPermission.ParentWebUrl;
                                        listpermission4.ImageUrl = current.SourceListPermission.ImageUrl;
                                        listpermission4.JobId = current.SourceListPermission.jobId;
                                        if (!permissionViewModels.Contains<CompareListPermissionViewModel>(listpermission4, (IEqualityComparer<CompareListPermissionViewModel>) listPermissionComparer))
                                            permissionViewModels.Add(listpermission4);
                                    }
                                    compareListPermissionViewModel = new CompareListPermissionViewModel();
                                    compareListPermissionViewModel.ListId = current.ListId;
                                    compareListPermissionViewModel.ListName = current.ListName;
                                    compareListPermissionViewModel.ListUniqueId = current.ListUniqueId;
                                    compareListPermissionViewModel.ListPermissionId = current.ListPermissionId;
                                    compareListPermissionViewModel.ListPermissionName = current.ListPermissionName;
                                    compareListPermissionViewModel.ListPermissionUniqueId = current.ListPermissionUniqueId;
                                    compareListPermissionViewModel.JobId = current.jobId;
                                    compareListPermissionViewModel.Flag = current.Flag;
                                    compareListPermissionViewModel.Difference = current.Difference;
                                    compareListPermissionViewModel.ParentWebUrl = current.ParentWebUrl;
                                    compareListPermissionViewModel.ImageUrl = current.ImageUrl;
                                    permissionViewModels.Add(compareListPermissionViewModel);
                                }
                            }
                        }
                        // Target-only records become models directly. Their Flag and Difference
                        // are copied, but there is no source side to pair with.
                        if (this._form._treelistView._trackChangesType.Contains(ShowTrackChangesType.TargetOnly))
                        {
                            foreach (CompareTargetListPermission current in targetOnlyPermissions)
                            {
                                compareTargetListPermission = new CompareListPermissionViewModel();
                                compareTargetListPermission.ListId = current.ListId;
                                compareTargetListPermission.ListName = current.ListName;
                                compareTargetListPermission.ListUniqueId = current.ListUniqueId;
                                compareTargetListPermission.ListPermissionId = current.ListPermissionId;
                                compareTargetListPermission.ListPermissionName = current.ListPermissionName;
                                compareTargetListPermission.ListPermissionUniqueId = current.ListPermissionUniqueId;
                                compareTargetListPermission.JobId = current.jobId;
                                compareTargetListPermission.Flag = current.Flag;
                                compareTargetListPermission.Difference = current.Difference;
                                compareTargetListPermission.ParentWebUrl = current.ParentWebUrl;
                                compareTargetListPermission.ImageUrl = current.ImageUrl;
                                permissionViewModels.Add(compareTargetListPermission);
                            }
                        }
                        // Collects one key per distinct list, by ID or by title and URL, and each
                        // key later becomes one top-level row.
                        List<ListProperty> listProperties = new List<ListProperty>();
                        foreach (CompareListPermissionViewModel current in permissionViewModels)
                        {
                            List<ListProperty> lmdList;
                            // With different agents, the IDs do not line up between sides, so
                            // lists are matched by title and web URL. Otherwise the list's ID
                            // is matched against the model's ListId.
                            if (this._form._agentType == AgentType.DifferentAgent)
                                lmdList = this._form.compareDataModelList.Where<List>(lst => lst.Title == current.ListName && lst.ParentWebUrl == current.ParentWebUrl).Select<List, ListProperty>(lst => new ListProperty()
                                {
                                    Title = lst.Title,
                                    Url = lst.ParentWebUrl
                                }).ToList<ListProperty>();
                            else
                                lmdList = this._form.compareDataModelList.Where<List>(lst => lst.ID == current.ListId).Select<List, ListProperty>(lst => new ListProperty()
                                {
                                    Id = lst.ID
                                }).ToList<ListProperty>();
                            // A list is added only if no entry with the same key is already
                            // collected, so two models on one list give one row.
                            foreach (ListProperty lstproperty in lmdList)
                            {
                                bool flag1 = false;
                                if (this._form._agentType == AgentType.DifferentAgent)
                                {
                                    // At site collection scope only the title is compared, the key
                                    // the lists are grouped by below. At other scopes the URL must
                                    // also match, so that lists with the same name on different
                                    // webs stay separate.
                                    if (this._form._settings[0].Scope == SiteCollectionScope)
                                        flag1 = listProperties.Where<ListProperty>(x => x.Title == lstproperty.Title).Count() > 0;
                                    else
                                        flag1 = listProperties.Where<ListProperty>(x => x.Title == lstproperty.Title && x.Url == lstproperty.Url).Count() > 0;
                                }
                                else
                                    flag1 = listProperties.Where<ListProperty>(x => x.Id == lstproperty.Id).Count() > 0;
                                // With different agents at site collection scope, lists on two
                                // webs with the same title share one key and therefore one row.
                                if (!flag1)
                                    listProperties.Add(lstproperty);
                            }
                        }
                        // listProperties is already unique by key from the loop above. This set
                        // applies only ListProperty's own equality on top of that.
                        HashSet<ListProperty> distinctListProperties = new HashSet<ListProperty>((IEnumerable<ListProperty>) listProperties);
                        foreach (ListProperty listproperty in distinctListProperties)
                        {
                            // Gathers the copy of the list from every job under this key, so one
                            // row can show the list side by side across all job columns.
                            List<List> lists = new List<List>();
                            if (this._form._agentType == AgentType.DifferentAgent)
                            {
                                if (this._form._settings[0].Scope == SiteCollectionScope)
                                    lists = this._form.compareDataModelList.Where<List>(m => m.Title == listproperty.Title).AsEnumerable<List>().ToList<List>();
                                else
                                    lists = this._form.compareDataModelList.Where<List>(m => m.Title == listproperty.Title && m.ParentWebUrl == listproperty.Url).AsEnumerable<List>().ToList<List>();
                            }
                            else
                                lists = this._form.compareDataModelList.Where<List>(m => m.ID == listproperty.Id).AsEnumerable<List>().ToList<List>();
                            // Each key gets exactly one top-level row, whose cells are filled per
                            // job below.
                            TreeGridNode listNode = null;
                            // Off the UI thread, the row is added through the WPF dispatcher, and
                            // the await makes sure listNode is set before it is used.
                            if (this._form._treeGridView.InvokeRequired)
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action) (() =>
                                {
                                    listNode = this._form._treeGridView.Nodes.Add("");
                                }));
                            else
                                listNode = this._form._treeGridView.Nodes.Add("");
                            // lists is never empty here, because the key came from a list in the
                            // same collection.
                            foreach (List list in lists)
                            {
                                // columnIndex counts positions in nodeInfoList and restarts for
                                // each list, so a list writes to the column of its job. For
                                // example, with jobs [7, 9] a list with JobId 9 goes to column 1.
                                int columnIndex = 0;
                                foreach (SPTreeNodeInformation nodeInformation in this._form.nodeInfoList)
                                {
                                    // Only the job entry that owns this list writes a cell, and
                                    // the other columns are left as they are.
                                    if (list.JobId == nodeInformation.JobId)
                                    {
                                        // Names come out like this: on the root web ("/")
                                        // "Docs[Documents]"; at site collection scope on another
                                        // web "Docs [Documents]"; otherwise "/sites/hr/Docs
                                        // [Documents]".
                                        string listDisplayName = "";
                                        if (this._form._settings[0].Scope == SiteCollectionScope)
                                        {
                                            if (list.ParentWebUrl == "/")
                                                listDisplayName = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                            else
                                                listDisplayName = string.Format("{0} [{1}]", list.RootFolder, list.Title);
                                        }
                                        else if (list.ParentWebUrl == "/")
                                            listDisplayName = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                        else
                                            listDisplayName = string.Format("{0}/{1} [{2}]", list.ParentWebUrl, list.RootFolder, list.Title);
                                        // All cells share one row image, so the last job written
                                        // decides the icon.
                                        TreeGridNode treeGridNode = listNode;
                                        ImageList.ImageCollection images = this._form._imageList.Images;
                                        // The image key is the file name of ImageUrl without any
                                        // query string. For example, "/img/doclib.png?rev=2" gives
                                        // "doclib.png".
                                        treeGridNode.Image = images[Path.GetFileName(list.ImageUrl).Split('?')[0]];
                                        // The same object is looked up again in
                                        // compareDataModelList only to build its tooltip URL.
                                        List<List> list1 = this._form.compareDataModelList;
                                        // The tooltip URL is the site URL plus the root folder of
                                        // this list.
                                        var siteInfo = list1.Where<List>(m => m == list).Select<List, UrlInfo<string>>(m => new UrlInfo<string>(m.SiteUrl + "/" + m.RootFolder)).FirstOrDefault<UrlInfo<string>>();
                                        // The display name and tooltip go into the cell for this
                                        // job's column.
                                        DataGridViewCell listFullName = listNode.Cells[columnIndex];
                                        listFullName.Value = listDisplayName;
                                        listFullName.ToolTipText = siteInfo.Url;
                                        // Permission rows are built only for lists whose ListViews
                                        // is not null.
                                        if (list.ListViews != null)
                                        {
                                            // Different agents collect permission names because
                                            // IDs differ between their sides, while a single agent
                                            // collects permission IDs of this list.
                                            List<string> listPermissionKeys = new List<string>();
                                            foreach (CompareListPermissionViewModel current in permissionViewModels)
                                            {
                                                if (this._form._agentType == AgentType.DifferentAgent)
                                                {
                                                    if (this._form._settings[0].Scope == SiteCollectionScope)
                                                    {
                                                        if (current.ListName == list.Title)
                                                            listPermissionKeys.Add(current.ListPermissionName);
                                                    }
                                                    else if (current.ParentWebUrl == list.ParentWebUrl && current.ListName == list.Title)
                                                        listPermissionKeys.Add(current.ListPermissionName);
                                                }
                                                else if (current.ListId == list.ID)
                                                    listPermissionKeys.Add(current.ListPermissionId);
                                            }
                                            // Duplicate keys, such as one name on both sides,
                                            // collapse into one child row.
                                            HashSet<string> distinctListPermissionKeys = new HashSet<string>((IEnumerable<string>) listPermissionKeys);
                                            foreach (string listPermission in distinctListPermissionKeys)
                                            {
                                                // Holds one ComparisonDetails per job that has this
                                                // permission, and it is stored on the row's Tag.
                                                List<ComparisonDetails> comparisonDetailsList = new List<ComparisonDetails>();
                                                // Child rows are built only while handling the first
                                                // list of the key. The loop below fills every job's
                                                // column at once, so later lists would only add
                                                // duplicate rows.
                                                if (list == lists[0])
                                                {
                                                    // permissionColumnIndex follows the same order as
                                                    // columnIndex, so a permission cell lines up under
                                                    // its list's job column.
                                                    int permissionColumnIndex = 0;
                                                    List<CompareListPermissionViewModel> listPermissionModels = new List<CompareListPermissionViewModel>();
                                                    // This filter uses the same matching rule as the key
                                                    // collection above, so it picks up the models for
                                                    // this permission on all sides and jobs.
                                                    if (this._form._agentType == AgentType.DifferentAgent)
                                                    {
                                                        if (this._form._settings[0].Scope == SiteCollectionScope)
                                                            listPermissionModels = permissionViewModels.Where<CompareListPermissionViewModel>(m => m.ListPermissionName == listPermission && m.ListName == list.Title).ToList<CompareListPermissionViewModel>();
                                                        else
                                                            listPermissionModels = permissionViewModels.Where<CompareListPermissionViewModel>(m => m.ListPermissionName == listPermission && m.ParentWebUrl == list.ParentWebUrl && m.ListName == list.Title).ToList<CompareListPermissionViewModel>();
                                                    }
                                                    else
                                                        listPermissionModels = permissionViewModels.Where<CompareListPermissionViewModel>(m => m.ListPermissionId == listPermission && m.ListId == list.ID).ToList<CompareListPermissionViewModel>();
                                                    // If no model matches this list, no child row is
                                                    // created.
                                                    if (listPermissionModels.Count > 0)
                                                    {
                                                        TreeGridNode listPermissionrow = null;
                                                        // This is the same dispatcher path as the list row,
                                                        // so listPermissionrow is set before its cells are
                                                        // touched.
                                                        if (this._form._treeGridView.InvokeRequired)
                                                            await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action) (() =>
                                                            {
                                                                listPermissionrow = listNode.Nodes.Add("");
                                                            }));
                                                        else
                                                            listPermissionrow = listNode.Nodes.Add("");
                                                        foreach (SPTreeNodeInformation treeNodeInformation in this._form.nodeInfoList)
                                                        {
                                                            // If several models share one job, each adds a
                                                            // ComparisonDetails entry, but the last one decides
                                                            // the cell text.
                                                            foreach (CompareListPermissionViewModel listPermissionModel in listPermissionModels)
                                                            {
                                                                if (listPermissionModel.JobId == treeNodeInformation.JobId)
                                                                {
                                                                    ComparisonDetails comparisonDetails = new ComparisonDetails();
                                                                    comparisonDetails.Type = SPTreeNodeType.LISTPERMISSION;
                                                                    // With a ListPermissionUniqueId of 0, the details
                                                                    // take their URL from a web in the same job. That is
                                                                    // the web whose ServerRelativeUrl equals the
                                                                    // FirstUniqueAncestorWeb of the list's parent web,
                                                                    // or null if there is none.
                                                                    if (listPermissionModel.ListPermissionUniqueId == 0)
                                                                    {
                                                                        string serverReativeWeb = this._form.compareDataModelWebs.Where<Web>(m => m.ID == list.ParentWebID && m.JobId == listPermissionModel.JobId).Select<Web, string>(m => m.FirstUniqueAncestorWeb).FirstOrDefault<string>();
                                                                        string url = this._form.compareDataModelWebs.Where<Web>(m => m.ServerRelativeUrl == serverReativeWeb && m.JobId == listPermissionModel.JobId).Select<Web, string>(m => m.ServerRelativeUrl).FirstOrDefault<string>();
                                                                        // Id, Url and Name are set only in this branch.
                                                                        // Other entries carry just UniqueId, JobId and
                                                                        // differences.
                                                                        comparisonDetails.Id = listPermissionModel.ListPermissionId;
                                                                        comparisonDetails.Url = url;
                                                                        comparisonDetails.Name = listPermissionModel.ListPermissionName;
                                                                    }
                                                                    comparisonDetails.UniqueId = listPermissionModel.ListPermissionUniqueId;
                                                                    comparisonDetails.JobId = listPermissionModel.JobId;
                                                                    // Difference is split on commas without trimming.
                                                                    // For example, "A,B" gives ["A","B"], and "A, B"
                                                                    // gives ["A"," B"].
                                                                    if (listPermissionModel.Difference != null)
                                                                        comparisonDetails.differences = listPermissionModel.Difference.Split(',').ToList<string>();
                                                                    comparisonDetailsList.Add(comparisonDetails);
                                                                    string str = listPermissionModel.ListPermissionName;
                                                                    DataGridViewCell cell = listPermissionrow.Cells[permissionColumnIndex];
                                                                    // Every permission row uses the "groups" image from
                                                                    // the form's image list.
                                                                    listPermissionrow.Image = this._form._imageList.Images["groups"];
                                                                    cell.Value = str;
                                                                    // Once any job's model is flagged Different, the
                                                                    // whole row turns red. Nothing here sets it back.
                                                                    if (listPermissionModel.Flag == "Different")
                                                                        listPermissionrow.DefaultCellStyle.ForeColor = Color.Red;
                                                                }
                                                            }
                                                            // The row icon shows only in columns that got a
                                                            // permission name, and stays hidden in empty ones.
                                                            TreeGridCell treeGridCell = listPermissionrow.Cells[permissionColumnIndex] as TreeGridCell;
                                                            if (treeGridCell.Value != null && treeGridCell.Value != (object) "")
                                                                treeGridCell.ImageVisible = true;
                                                            else
                                                                treeGridCell.ImageVisible = false;
                                                            // Advances once per job entry, whether or not a
                                                            // model matched it.
                                                            ++permissionColumnIndex;
                                                        }
                                                        // Entries are sorted by JobId before being stored in
                                                        // Tag, so their order does not depend on model
                                                        // order.
                                                        comparisonDetailsList = comparisonDetailsList.OrderBy<ComparisonDetails, int>(m => m.JobId).ToList<ComparisonDetails>();
                                                        listPermissionrow.Tag = comparisonDetailsList;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    // Runs for every job column, so the list icon shows only where
                                    // a job wrote a display name.
                                    TreeGridCell cell1 = listNode.Cells[columnIndex] as TreeGridCell;
                                    if (cell1.Value != null && cell1.Value != (object) "")
                                        cell1.ImageVisible = true;
                                    else
                                        cell1.ImageVisible = false;
                                    // This moves to the next column even when the job did not
                                    // match, which keeps columns aligned with nodeInfoList.
                                    ++columnIndex;
                                }
                            }
                        }
                    }
                    finally
                    {
                        // Disposal happens here so the context is released even when a query or
                        // grid update throws.
                        if (context != null)
                            context.Dispose();
                    }
                }
                catch (Exception ex)
                {
                    // Errors are logged under these labels and not rethrown. Rows added before the
                    // failure stay in the grid.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeTrackerForm", "ShowData(WebTemplate)", ex);
                }
            }
        }
    }
}
