/*
 * Builds the site-collection rows of the comparison tree grid from the stored source and target
 * site collection records. It reads source records with no linked target, target records flagged
 * "Different" or "Same" that have a linked source, and target records with no matching source,
 * keeping each group only when the tree list view's selected change types ask for it, and turns
 * each record into a view model. The models are then grouped by server-relative URL for a
 * DifferentAgent comparison, or by site collection id otherwise, and each group becomes one grid
 * row. Each model fills the column whose position in the tracker's node info list carries the same
 * job id, and the row's Tag receives the per-job comparison details in job order. Row creation is
 * marshalled onto the grid's owning thread.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Collections.Concurrent;
using System.Data.Entity;
using System.Linq.Expressions;
using Pelvera.SPInsight.Core.Compare;
using System.Data.SqlClient;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.Core;
using System.Xml;
using Microsoft.SharePoint.Client;
using System.Data;
using System.Drawing;
using System.Security.Policy;
using Pelvera.SPInsight.UserControls.Advanced;
using System.Windows;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteCollectionTracker : ITracker, IDisposable
        {
            /// <summary>
            /// The method contains no await, so the whole body runs synchronously on the caller's
            /// thread; because it is async void, the catch block at the end is the only place its
            /// exceptions are handled.
            /// </summary>
            async void LoadSiteCollectionNodes() 
            {
                try
                {
                    // Clearing first means every call rebuilds the site-collection level from
                    // scratch instead of appending to rows left by an earlier load.
                    _compareTracker._treeGridView.Nodes.Clear();
                    // Used only to stop a source record from being added twice when it is linked
                    // to several target records.
                    var comparer = new CompareSiteCollectionComparer();
                    // Every query below is read inside this using block, so the deferred queries
                    // must be enumerated before the context is disposed.
                    using (var context = new SharePointContext(_compareTracker.DBConnectionString.GetConnectionString()))
                    {
                        // Deferred query for source records whose uniqueId is not referenced by
                        // any target record's linked source; it is only run when the loop that
                        // follows enumerates it.
                        var csm = context.SourceSiteCollection.Where(sourcesite => !(context.TargetSiteCollection.Select(x => x.SourceSiteCollection.uniqueId).Contains(sourcesite.uniqueId)));
                        // Only target records that still have a linked source are kept here;
                        // targets without one are handled by the query further down.
                        var _differentSite = context.TargetSiteCollection.Where(m => m.Flag == "Different" &&  m.SourceSiteCollection != null).AsEnumerable().Select(m => m);
                        var _sameSite = context.TargetSiteCollection.Where(m => m.Flag == "Same" &&  m.SourceSiteCollection != null ).AsEnumerable().Select(m => m);
                        // ToList runs both flagged queries now and materialises the results while
                        // the context is still open.
                        List<CompareTargetSiteCollection> _differentSiteNodes = _differentSite.ToList();
                        List<CompareTargetSiteCollection> _sameSiteNode = _sameSite.ToList();
                        List<CompareSiteCollectionViewModel> models = new List<CompareSiteCollectionViewModel>();
                        // Source-only records yield a single model with no Difference or Flag, so
                        // their row cell is filled but never coloured red.
                        if (_compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.All) || _compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.MissingInSource))
                        {
                            foreach (var sourceSite in csm)
                            {
                                CompareSiteCollectionViewModel _newSourceSite = new CompareSiteCollectionViewModel();
                                _newSourceSite.Url = sourceSite.Url;
                                _newSourceSite.ServerRelativeUrl = sourceSite.ServerRelativeUrl;
                                _newSourceSite.SiteCollectionId = sourceSite.SiteCollectionId;
                                _newSourceSite.SiteCollectionUniqueId = sourceSite.SiteCollectionUniqueId;
                                _newSourceSite.JobId = sourceSite.jobId;
                                models.Add(_newSourceSite);
                            }
                        }

                        // Pairs flagged "Different" are added only when RunningSite is selected;
                        // choosing All on its own does not add them.
                        if (_compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.RunningSite))
                        {
                            foreach (var targetSite in _differentSiteNodes)
                            {
                                if (targetSite != null)
                                {
                                    if (targetSite.SourceSiteCollection != null)
                                    {
                                        CompareSiteCollectionViewModel _newSourceSite = new CompareSiteCollectionViewModel();
                                        _newSourceSite.Url = targetSite.SourceSiteCollection.Url;
                                        _newSourceSite.ServerRelativeUrl = targetSite.SourceSiteCollection.ServerRelativeUrl;
                                        _newSourceSite.SiteCollectionId = targetSite.SourceSiteCollection.SiteCollectionId;
                                        _newSourceSite.SiteCollectionUniqueId = targetSite.SourceSiteCollection.SiteCollectionUniqueId;
                                        _newSourceSite.JobId = targetSite.SourceSiteCollection.jobId;
                                        // With a source linked to two "Different" targets, the
                                        // source model is added once and both target models are
                                        // added, so all three land in the same group later.
                                        if (!models.Contains(_newSourceSite, comparer))
                                        {
                                            models.Add(_newSourceSite);
                                        }
                                    }
                                    // The target-side model keeps Flag and Difference, which later
                                    // decide the row colour and the details list.
                                    var models1 = new CompareSiteCollectionViewModel();
                                    models1.Url = targetSite.Url;
                                    models1.ServerRelativeUrl = targetSite.ServerRelativeUrl;
                                    models1.SiteCollectionId = targetSite.SiteCollectionId;
                                    models1.JobId = targetSite.jobId;
                                    models1.Difference = targetSite.Difference;
                                    models1.Flag = targetSite.Flag;
                                    models1.SiteCollectionUniqueId = targetSite.SiteCollectionUniqueId;
                                    models.Add(models1);
                                }
                            }
                        }
                        // Same-flagged pairs are built the same way as the Different ones, with
                        // the same duplicate check on the source model.
                        if (_compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.All))
                        {
                            foreach (var targetSite in _sameSiteNode)
                            {
                                if (targetSite != null)
                                {
                                    if (targetSite.SourceSiteCollection != null)
                                    {
                                        CompareSiteCollectionViewModel _newSourceSite = new CompareSiteCollectionViewModel();
                                        _newSourceSite.Url = targetSite.SourceSiteCollection.Url;
                                        _newSourceSite.ServerRelativeUrl = targetSite.SourceSiteCollection.ServerRelativeUrl;
                                        _newSourceSite.SiteCollectionId = targetSite.SourceSiteCollection.SiteCollectionId;
                                        _newSourceSite.SiteCollectionUniqueId = targetSite.SourceSiteCollection.SiteCollectionUniqueId;
                                        _newSourceSite.JobId = targetSite.SourceSiteCollection.jobId;
                                        if (!models.Contains(_newSourceSite, comparer))
                                        {
                                            models.Add(_newSourceSite);
                                        }
                                    }
                                    var models1 = new CompareSiteCollectionViewModel();
                                    models1.Url = targetSite.Url;
                                    models1.ServerRelativeUrl = targetSite.ServerRelativeUrl;
                                    models1.SiteCollectionId = targetSite.SiteCollectionId;
                                    models1.JobId = targetSite.jobId;
                                    models1.Difference = targetSite.Difference;
                                    models1.Flag = targetSite.Flag;
                                    models1.SiteCollectionUniqueId = targetSite.SiteCollectionUniqueId;
                                    models.Add(models1);
                                }
                            }
                        }
                        // Target-only records carry their own Flag and Difference but no source
                        // model is produced for them.
                        if (_compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.All) || _compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.MissingInTarget))
                        {
                            // Deferred query for target records whose linked source uniqueId does
                            // not appear among the stored source records.
                            var result = context.TargetSiteCollection.Where(targetSite => !(context.SourceSiteCollection.Select(x => x.uniqueId).Contains(targetSite.SourceSiteCollection.uniqueId)));
                            foreach (var targetSite in result)
                            {
                                var models1 = new CompareSiteCollectionViewModel();
                                models1.Url = targetSite.Url;
                                models1.ServerRelativeUrl = targetSite.ServerRelativeUrl;
                                models1.SiteCollectionId = targetSite.SiteCollectionId;
                                models1.JobId = targetSite.jobId;
                                models1.Difference = targetSite.Difference;
                                models1.Flag = targetSite.Flag;
                                models1.SiteCollectionUniqueId = targetSite.SiteCollectionUniqueId;
                                models.Add(models1);
                            }
                        }

                        // The grouping key depends on the agent type: for DifferentAgent the
                        // server-relative URL is used, otherwise the site collection id, so a
                        // source and target model with equal keys share one row.
                        HashSet<string> NewsiteCollectionViewModels;
                        List<string> collect = new List<string>();
                        foreach (var item in models)
                        {
                            if (_compareTracker._agentType == AgentType.DifferentAgent)
                            {
                                collect.Add(item.ServerRelativeUrl);
                            }
                            else
                            {
                                collect.Add(item.SiteCollectionId);    
                            }
                        }
                        // The HashSet removes repeated keys, so each distinct key produces exactly
                        // one row.
                        NewsiteCollectionViewModels = new HashSet<string>(collect);
                        foreach (var site in NewsiteCollectionViewModels)
                        {
                            
                            ComparisonDetails details;
                            TreeGridNode siteCollectionNode = null;
                            List<ComparisonDetails> _compareItem = new List<ComparisonDetails>();
                            List<CompareSiteCollectionViewModel> newmodels = new List<CompareSiteCollectionViewModel>();
                            // Collects every model with this key; these are the cells that make up
                            // the one row.
                            if (_compareTracker._agentType == AgentType.DifferentAgent)
                            {
                                newmodels = models.Where(m => m.ServerRelativeUrl == site).AsEnumerable().Select(m => m).ToList();
                            }
                            else
                            {
                                 newmodels = models.Where(m => m.SiteCollectionId == site).AsEnumerable().Select(m => m).ToList();
                            }
                            siteCollectionNode = null;

                            // Node creation, cell values and Tag are applied on the grid's
                            // owning thread.
                            Action fillRow = () =>
                            {
                            // The node is created with empty text; its visible values come from
                            // the per-job cells set below.
                            siteCollectionNode = _compareTracker._treeGridView.Nodes.Add("");
                            foreach (CompareSiteCollectionViewModel model in newmodels)
                            {
                                // The column index is reset for each model and advanced once per
                                // entry in the node info list, so it equals that entry's position;
                                // with jobs listed as [5, 7], a model with JobId 7 is written to
                                // column 1.
                                Int32 column = 0;
                                foreach (var jobmodel in _compareTracker.nodeInfoList)
                                {
                                    // A model whose JobId matches no entry in the node info list
                                    // fills no cell and adds no details.
                                    if (model.JobId == jobmodel.JobId)
                                    {
                                        details = new ComparisonDetails();
                                        details.Type = SPTreeNodeType.SiteCollection;
                                        details.UniqueId = model.SiteCollectionUniqueId;
                                        details.JobId = model.JobId;
                                        if (model.Difference != null)
                                        {
                                            // A Difference of "Title,Owner" becomes the list
                                            // ["Title", "Owner"]; when Difference is null the
                                            // details keep whatever differences value they were
                                            // created with.
                                            details.differences = model.Difference.Split(new char[1] { ',' }).ToList();
                                        }
                                        _compareItem.Add(details);
                                        string _url = model.Url;
                                        siteCollectionNode.Image = _compareTracker._imageList.Images["Sitecollection"];
                                        DataGridViewCell _cell1 = siteCollectionNode.Cells[column];
                                        _cell1.Value = _url;
                                        // The colour is set on the row's default style, so one
                                        // "Different" model turns the whole row red, including the
                                        // cells of the other jobs.
                                        if (model.Flag == "Different")
                                        {
                                            siteCollectionNode.DefaultCellStyle.ForeColor = Color.Red;
                                        }
                                    }

                                    // This runs for every column on every model pass, so each
                                    // cell's image is shown only while that cell holds a value.
                                    TreeGridCell _cell = siteCollectionNode.Cells[column] as TreeGridCell;
                                    if (_cell.Value != null && _cell.Value != "")
                                    {
                                        _cell.ImageVisible = true;
                                    }
                                    else
                                    {
                                        _cell.ImageVisible = false;
                                    }
                                    column++;
                                }
                            }
                            // Sorting by JobId gives the Tag list a fixed order regardless of the
                            // order the models were added in.
                            _compareItem = _compareItem.OrderBy(m => m.JobId).ToList();
                            siteCollectionNode.Tag = _compareItem;
                            };
                            // Invoke waits for fillRow to finish on the UI thread, so the loop
                            // moves to the next key only after this row is complete.
                            if (_compareTracker._treeGridView.InvokeRequired)
                            {
                                _compareTracker._treeGridView.Invoke(fillRow);
                            }
                            else
                            {
                                fillRow();
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    // Any failure while querying or filling rows is logged and the method returns,
                    // leaving whatever rows were already added.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeTrackerForm", "LoadSiteCollectionNodes()", e);
                }
            }
        }
    }
}
