/*
 * Rebuilds the site content type comparison grid from the results stored in the comparison
 * database. The method reads source and target content type rows through SharePointContext. It
 * turns the rows picked by the tracker's ShowTrackChangesType filters into flat view-model rows.
 * It then groups them by site, using the server-relative URL for DifferentAgent and the site id
 * otherwise, and by content type, using the name or the id under the same switch. Each site
 * becomes a top-level node and each content type a child node, with one cell per entry of the
 * owner's nodeInfoList, matched by JobId.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Controls.Primitives;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.UserControls.Advanced;
using System.Windows.Forms;
using System.Collections;
using Pelvera.Windows.Application;
using Pelvera.Windows.Application.Logging;
using System.Data.Entity;

namespace Pelvera.SPInsight.Compare {
    public partial class CompareTracker : IDisposable {
        internal partial class SiteContentTypeResultTracker : ITracker, IDisposable {
            /// <summary>
            /// Being async void, callers cannot await it, and exceptions raised inside the try
            /// block end up only in the error log.
            /// </summary>
            public async void fqC() {
                try {
                    // When called off the grid's thread, the method queues itself on that thread
                    // and returns. The queued call is not awaited, so the caller goes on before
                    // the grid is rebuilt.
                    if (this.ownerTracker._treeGridView.InvokeRequired) {
                        this.ownerTracker._treeGridView.BeginInvoke(new Action(this.fqC));
                        return;
                    }
                    // Clearing first makes each call replace the whole tree, so repeated calls do
                    // not pile up nodes.
                    this.ownerTracker._treeGridView.Nodes.Clear();
                    // Used only to keep a source row from being added twice when several target
                    // rows point to the same source; target rows are added without this check.
                    var additionalComparer = new CompareSiteContentTypeComparer();
                    // Every query here reads through this context, so each must be enumerated
                    // before the block ends and the context is disposed.
                    using (var context = new SharePointContext(this.ownerTracker.DBConnectionString.GetConnectionString())) {
                        List<CompareTargetSiteContentType> _ContentysUniquetypeIDsOfDestination = new List<CompareTargetSiteContentType>();
                        List<CompareTargetSiteContentType> _confictorchangedcontentypeslist = new List<CompareTargetSiteContentType>();
                        // Source content types that no target row refers to. This deferred query
                        // runs only in the ShowAll section.
                        IEnumerable<CompareSourceSiteContentType> _ContentysUniquetypeIDsOfSource = context.SourceSiteContentTypes.Where((p) => p.TargetSiteContentTypes.Count == 0).Distinct();
                        // Target rows whose linked source uniqueId is absent from the set of all
                        // source uniqueIds. It runs only if ShowUnchanged is selected.
                        IEnumerable<CompareTargetSiteContentType> _ContentypesUniquetypeIDsInImport = context.TargetSiteContentTypes.Where(targetSiteContentType => !context.SourceSiteContentTypes.Select(sourceSiteContentType => sourceSiteContentType.uniqueId).Contains(targetSiteContentType.SourceSiteContentType.uniqueId)).Distinct();
                        // Holds target rows flagged "Different" that have a source row; they feed
                        // the NotInSource section.
                        IEnumerable<CompareTargetSiteContentType> _Filteredunchangedcontentypes = context.TargetSiteContentTypes.Where(m => m.Flag == "Different" && m.SourceSiteContentType != null).AsEnumerable().Select((m) => { return m; });
                        // Holds target rows flagged "Same" that have a source row; they feed the
                        // ShowConflict section. AsEnumerable makes the identity Select run in
                        // memory after the database filter.
                        IEnumerable<CompareTargetSiteContentType> _Filteredchangedcontentypes = context.TargetSiteContentTypes.Where(m => m.Flag == "Same" && m.SourceSiteContentType != null).AsEnumerable().Select((m) => { return m; });
                        // ToList runs both flag queries now, while the context is open.
                        _ContentysUniquetypeIDsOfDestination = _Filteredunchangedcontentypes.ToList();
                        _confictorchangedcontentypeslist = _Filteredchangedcontentypes.ToList();
                        List<CompareSiteContentTypeViewModel> _Resultitems = new List<CompareSiteContentTypeViewModel>();
                        // Each selected ShowTrackChangesType appends its own rows, so selecting
                        // several types joins their rows and selecting none leaves the tree empty.
                        // Source rows added here carry no Flag or Difference.
                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.ShowAll)) {
                            foreach (var a in _ContentysUniquetypeIDsOfSource) {
                                CompareSiteContentTypeViewModel r = new CompareSiteContentTypeViewModel();
                                r.Url = a.Url;
                                r.ServerRelativeUrl = a.ServerRelativeUrl;
                                r.SiteUniqueId = a.SiteUniqueId;
                                r.SiteId = a.SiteId;
                                r.SiteContentTypeId = a.SiteContentTypeId;
                                r.SiteContentTypeName = a.SiteContentTypeName;
                                r.SiteContentTypeUniqueId = a.SiteContentTypeUniqueId;
                                r.JobId = a.jobId;
                                _Resultitems.Add(r);
                            }
                        }
                        // For each "Different" target, the linked source row goes in first, then
                        // the target row with its Flag and Difference. The two rows land under the
                        // same site only if they share the grouping key.
                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.NotInSource)) {
                            foreach (var i in _ContentysUniquetypeIDsOfDestination) {
                                if (i != null) {
                                    if (i.SourceSiteContentType != null) {
                                        CompareSiteContentTypeViewModel r = new CompareSiteContentTypeViewModel();
                                        r.Url = i.SourceSiteContentType.Url;
                                        r.ServerRelativeUrl = i.SourceSiteContentType.ServerRelativeUrl;
                                        r.SiteUniqueId = i.SourceSiteContentType.SiteUniqueId;
                                        r.SiteId = i.SourceSiteContentType.SiteId;
                                        r.SiteContentTypeId = i.SourceSiteContentType.SiteContentTypeId;
                                        r.SiteContentTypeName = i.SourceSiteContentType.SiteContentTypeName;
                                        r.SiteContentTypeUniqueId = i.SourceSiteContentType.SiteContentTypeUniqueId;
                                        r.JobId = i.SourceSiteContentType.jobId;
                                        // Contains with the comparer scans the whole list, so each
                                        // check grows with the number of rows already collected.
                                        if (!_Resultitems.Contains(r, additionalComparer))
                                            _Resultitems.Add(r);
                                    }
                                    // The target row is added without the duplicate check, so
                                    // equal target rows each appear.
                                    CompareSiteContentTypeViewModel targetRow = new CompareSiteContentTypeViewModel();
                                    targetRow.Url = i.Url;
                                    targetRow.ServerRelativeUrl = i.ServerRelativeUrl;
                                    targetRow.SiteUniqueId = i.SiteUniqueId;
                                    targetRow.SiteId = i.SiteId;
                                    targetRow.SiteContentTypeId = i.SiteContentTypeId;
                                    targetRow.SiteContentTypeName = i.SiteContentTypeName;
                                    targetRow.SiteContentTypeUniqueId = i.SiteContentTypeUniqueId;
                                    targetRow.JobId = i.jobId;
                                    targetRow.Flag = i.Flag;
                                    targetRow.Difference = i.Difference;
                                    _Resultitems.Add(targetRow);
                                }
                            }
                        }
                        // Same source-then-target pattern as the NotInSource section, applied to
                        // target rows flagged "Same".
                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.ShowConflict)) {
                            foreach (var s in _confictorchangedcontentypeslist) {
                                if (s != null) {
                                    if (s.SourceSiteContentType != null) {
                                        CompareSiteContentTypeViewModel r = new CompareSiteContentTypeViewModel();
                                        r.Url = s.SourceSiteContentType.Url;
                                        r.ServerRelativeUrl = s.SourceSiteContentType.ServerRelativeUrl;
                                        r.SiteUniqueId = s.SourceSiteContentType.SiteUniqueId;
                                        r.SiteId = s.SourceSiteContentType.SiteId;
                                        r.SiteContentTypeId = s.SourceSiteContentType.SiteContentTypeId;
                                        r.SiteContentTypeName = s.SourceSiteContentType.SiteContentTypeName;
                                        r.SiteContentTypeUniqueId = s.SourceSiteContentType.SiteContentTypeUniqueId;
                                        r.JobId = s.SourceSiteContentType.jobId;
                                        if (!_Resultitems.Contains(r, additionalComparer))
                                            _Resultitems.Add(r);
                                    }
                                    // These rows keep Flag "Same", so they are not painted red
                                    // later; only "Different" does that.
                                    CompareSiteContentTypeViewModel targetRow = new CompareSiteContentTypeViewModel();
                                    targetRow.Url = s.Url;
                                    targetRow.ServerRelativeUrl = s.ServerRelativeUrl;
                                    targetRow.SiteUniqueId = s.SiteUniqueId;
                                    targetRow.SiteId = s.SiteId;
                                    targetRow.SiteContentTypeId = s.SiteContentTypeId;
                                    targetRow.SiteContentTypeName = s.SiteContentTypeName;
                                    targetRow.SiteContentTypeUniqueId = s.SiteContentTypeUniqueId;
                                    targetRow.JobId = s.jobId;
                                    targetRow.Flag = s.Flag;
                                    targetRow.Difference = s.Difference;
                                    _Resultitems.Add(targetRow);
                                }
                            }
                        }

                        // Rows from the unmatched-target query are added as they are, each with
                        // its own Flag and Difference and no source row beside it.
                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.ShowUnchanged))
                        {
                            foreach (var t in _ContentypesUniquetypeIDsInImport)
                            {
                                CompareSiteContentTypeViewModel r = new CompareSiteContentTypeViewModel();
                                r.Url = t.Url;
                                r.ServerRelativeUrl = t.ServerRelativeUrl;
                                r.SiteUniqueId = t.SiteUniqueId;
                                r.SiteId = t.SiteId;
                                r.SiteContentTypeId = t.SiteContentTypeId;
                                r.SiteContentTypeName = t.SiteContentTypeName;
                                r.SiteContentTypeUniqueId = t.SiteContentTypeUniqueId;
                                r.JobId = t.jobId;
                                r.Flag = t.Flag;
                                r.Difference = t.Difference;
                                _Resultitems.Add(r);
                            }
                        }
                        // DifferentAgent groups by server-relative URL, any other agent by site
                        // id. The same rule later picks the webs and filters the rows, so the
                        // three places must stay in step.
                        List<string> __Destinationitems = new List<string>();
                        foreach (CompareSiteContentTypeViewModel _item in _Resultitems) {
                            if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                                __Destinationitems.Add(_item.ServerRelativeUrl);
                            else
                                __Destinationitems.Add(_item.SiteId);
                        }
                        // The HashSet drops repeated keys so each site gets one top-level node.
                        // Node order follows the set's iteration order, not the order of the
                        // result rows.
                        HashSet<string> _allchangedcontentypes = new HashSet<string>(__Destinationitems);
                        foreach (var site in _allchangedcontentypes) {
                            TreeGridNode siteNode = null;
                            List<Web> _webitems = new List<Web>();

                            // Webs are matched on the same key. A key with no matching web still
                            // gets an empty top-level node below.
                            if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                                _webitems = this.ownerTracker.compareDataModelWebs.Where(w => w.ServerRelativeUrl == site).AsEnumerable().ToList();
                            else
                                _webitems = this.ownerTracker.compareDataModelWebs.Where(w => w.SiteCollectionID == site).AsEnumerable().ToList();
                            // The node starts with empty text; its cells are filled per job below.
                            if (this.ownerTracker._treeGridView.InvokeRequired)
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke((System.Action)(() => { siteNode = this.ownerTracker._treeGridView.Nodes.Add(""); }));
                            else
                                siteNode = this.ownerTracker._treeGridView.Nodes.Add("");
                            // Column index i restarts at zero for each web and advances once per
                            // nodeInfoList entry, so column k stands for the k-th job. Example:
                            // with jobs A then B and a web of job B, only cell 1 gets the web URL.
                            foreach (var web in _webitems) {
                                int i = 0;
                                foreach (SPTreeNodeInformation __SourceNodeInformation in this.ownerTracker.nodeInfoList) {
                                    // A web fills only the column of its own job. Other columns
                                    // keep what earlier webs wrote, or stay empty.
                                    if (web.JobId == __SourceNodeInformation.JobId) {
                                        string text = web.Url;
                                        siteNode.Image = this.ownerTracker._imageList.Images["site"];
                                        var cell = siteNode.Cells[i];
                                        cell.Value = text;
                                        // The content type set below is built from the rows of
                                        // this site in the result list, not only from this web's
                                        // content types.
                                        if (web.WebContentTypes != null) {
                                            List<string> __contentypeyitems = new List<string>();
                                            // Re-filters all result rows by the current site key,
                                            // using the same agent-type switch as the grouping.
                                            List<CompareSiteContentTypeViewModel> _siteResultitems = _Resultitems.Where(s => (this.ownerTracker._agentType == AgentType.DifferentAgent ? s.ServerRelativeUrl : s.SiteId) == site).ToList();
                                            foreach (CompareSiteContentTypeViewModel _cititem in _siteResultitems) {
                                                if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                                                    __contentypeyitems.Add(_cititem.SiteContentTypeName);
                                                else
                                                    __contentypeyitems.Add(_cititem.SiteContentTypeId);
                                            }
                                            // Distinct content type keys. Under DifferentAgent,
                                            // content types with the same name in different jobs
                                            // share one child row.
                                            HashSet<string> _allitems = new HashSet<string>(__contentypeyitems);
                                            foreach (var siteContentType in _allitems) {
                                                TreeGridNode siteContentTyperow = null;
                                                List<CompareSiteContentTypeViewModel> _siteContentTypeitems = new List<CompareSiteContentTypeViewModel>();
                                                if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                                                    _siteContentTypeitems = _siteResultitems.Where(s => s.SiteContentTypeName == siteContentType).ToList();
                                                else
                                                    _siteContentTypeitems = _siteResultitems.Where(s => s.SiteContentTypeId == siteContentType).ToList();
                                                // Child rows are built only while processing the
                                                // first web, so a site with several webs does not
                                                // repeat its content types once per web.
                                                if (_siteContentTypeitems.Count > 0 && web == _webitems[0]) {
                                                    if (this.ownerTracker._treeGridView.InvokeRequired)
                                                        await System.Windows.Application.Current.Dispatcher.BeginInvoke((System.Action)(() => { siteContentTyperow = siteNode.Nodes.Add(""); }));
                                                    else
                                                        siteContentTyperow = siteNode.Nodes.Add("");
                                                    List<Pelvera.SPInsight.Core.Models.ComparisonDetails> comparisonDetails = new List<Pelvera.SPInsight.Core.Models.ComparisonDetails>();
                                                    // row is the child row's column index. It follows
                                                    // nodeInfoList order, the same layout as the site
                                                    // node's columns.
                                                    int row = 0;
                                                    // Each job column gets the name from the result row
                                                    // with that JobId. ComparisonDetails are collected
                                                    // for every match across all columns.
                                                    foreach (var sitecontenttyperow in this.ownerTracker.nodeInfoList) {
                                                        foreach (CompareSiteContentTypeViewModel _resultItem in _siteContentTypeitems) {
                                                            if (_resultItem.JobId == sitecontenttyperow.JobId) {
                                                                Pelvera.SPInsight.Core.Models.ComparisonDetails componmnets = new Pelvera.SPInsight.Core.Models.ComparisonDetails();
                                                                componmnets.Type = SPTreeNodeType.ContentType;
                                                                componmnets.UniqueId = _resultItem.SiteContentTypeUniqueId;
                                                                componmnets.JobId = _resultItem.JobId;
                                                                // Difference holds comma-separated entries;
                                                                // "Name,Group", for example, becomes two entries. A
                                                                // null Difference leaves differences unassigned.
                                                                if (_resultItem.Difference != null)
                                                                    componmnets.differences = _resultItem.Difference.Split(',').ToList();
                                                                comparisonDetails.Add(componmnets);
                                                                var contentTypeName = _resultItem.SiteContentTypeName;
                                                                var cell1 = siteContentTyperow.Cells[row];
                                                                siteContentTyperow.Image = this.ownerTracker._imageList.Images["ContentType"];
                                                                cell1.Value = contentTypeName;
                                                                // A single "Different" row is enough to turn the
                                                                // whole child row's text red, in every column.
                                                                if (_resultItem.Flag == "Different")
                                                                    siteContentTyperow.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                            }
                                                        }
                                                        // The content type icon shows only in columns that
                                                        // received a name, so empty job columns show no
                                                        // icon.
                                                        var treeGridCell1 = siteContentTyperow.Cells[row] as TreeGridCell;
                                                        if (treeGridCell1.Value != null && treeGridCell1.Value != "")
                                                            treeGridCell1.ImageVisible = true;
                                                        else
                                                            treeGridCell1.ImageVisible = false;
                                                        row++;
                                                    }
                                                    // Sorting by JobId gives readers of Tag a fixed
                                                    // order whatever the nodeInfoList order.
                                                    comparisonDetails = comparisonDetails.OrderBy(m => m.JobId).ToList();
                                                    siteContentTyperow.Tag = comparisonDetails;
                                                }
                                            }
                                        }
                                    }
                                    // Same icon rule for the site node: a column shows the site
                                    // icon only if it holds a web URL.
                                    var treeGridCell = siteNode.Cells[i] as TreeGridCell;
                                    if (treeGridCell.Value != null && treeGridCell.Value != "")
                                        treeGridCell.ImageVisible = true;
                                    else
                                        treeGridCell.ImageVisible = false;
                                    i++;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex) {
                    // A failure is logged under the form and method names, and the grid keeps
                    // whatever nodes were added before it.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeTrackerForm", "fqC()", ex);
                }
            }
        }
    }
}
