/*
 * Rebuilds the list comparison tree grid from the comparison results stored in the database. It
 * opens a SharePointContext and queries source lists and target lists. It flattens the categories
 * chosen in _trackChangesType into CompareListViewModel rows, then groups the rows under keys
 * taken from compareDataModelList. It adds one grid node per non-empty group, with one column per
 * entry of nodeInfoList. The method touches only the tracker's grid, image list and settings, and
 * it must run on the grid's UI thread.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class ListTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Clears and refills the tree grid in one pass. Exceptions are written to the error
            /// log and not rethrown, so a caller awaiting this task sees it finish normally even
            /// when the load fails.
            /// </summary>
            internal async Task TrackChangesAsync()
            {
                try
                {
                    // The grid can only be changed on the thread that created it, so a call from
                    // another thread is sent there first.
                    if (this.tracker._treeGridView.InvokeRequired)
                    {
                        // Control.Invoke runs this same method on the UI thread and passes back
                        // the Task it returns, which is then awaited. The return stops the calling
                        // thread from running the body a second time.
                        await (Task)this.tracker._treeGridView.Invoke(new Func<Task>(this.TrackChangesAsync));
                        return;
                    }
                    // Clearing first means repeated calls replace the tree rather than append to
                    // it.
                    this.tracker._treeGridView.Nodes.Clear();
                    // The context stays open until the finally block. The deferred queries below
                    // (source2 and source3) only run when their foreach loops enumerate them, so
                    // they need the open context.
                    SharePointContext context = new SharePointContext(this.tracker.DBConnectionString.GetConnectionString());
                    try
                    {
                        List<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList> items = new List<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList>();
                        List<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList> targetItems = new List<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList>();
                        DbSet<Pelvera.SPInsight.Core.Compare.DataModels.CompareSourceList> sourceLists = context.SourceLists;
                        // These are source lists with no target list pointing at them, meaning
                        // lists that exist only on the source side.
                        IQueryable<Pelvera.SPInsight.Core.Compare.DataModels.CompareSourceList> where = Queryable.Where(sourceLists, source => source.TargetedLists.Count == 0);
                        IQueryable<Pelvera.SPInsight.Core.Compare.DataModels.CompareSourceList> source2 = Queryable.Distinct(where);
                        DbSet<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList> targetLists = context.TargetLists;
                        // These are target lists whose source list's uniqueId does not appear
                        // among any source list. Entity Framework translates the nested Contains
                        // into a subquery.
                        IQueryable<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList> source3 = Queryable.Where(targetLists, targetlist => !context.SourceLists.Select(x => x.uniqueId).Contains(targetlist.SourceList.uniqueId));
                        DbSet<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList> targetLists2 = context.TargetLists;
                        // AsEnumerable keeps this deferred. The query against the database runs
                        // when ToList is called on the next lines.
                        IEnumerable<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList> source4 = Queryable.Where(targetLists2, m => m.Flag == "Different" && m.SourceList != null).AsEnumerable<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList>();
                        IEnumerable<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList> differenceListItems = Enumerable.Select(source4, m => m);
                        DbSet<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList> targetLists3 = context.TargetLists;
                        // This query is built the same way as the "Different" one, but it selects
                        // target lists flagged "Same".
                        IEnumerable<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList> source5 = Queryable.Where(targetLists3, m => m.Flag == "Same" && m.SourceList != null).AsEnumerable<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList>();
                        IEnumerable<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList> sameListItems = Enumerable.Select(source5, m => m);
                        // Both result sets are read into memory here, while the context is still
                        // open.
                        items = differenceListItems.ToList<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList>();
                        targetItems = sameListItems.ToList<Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList>();
                        List<CompareListViewModel> compareList = new List<CompareListViewModel>();
                        CompareListView compareListView = new CompareListView();
                        CompareListView compareListView3 = new CompareListView();
                        // Each category is added only when its flag is set in the view's
                        // _trackChangesType. With no flags set, compareList stays empty and no
                        // nodes are built.
                        if (this.tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.SourceLists))
                        {
                            foreach (Pelvera.SPInsight.Core.Compare.DataModels.CompareSourceList compareSourceList in source2)
                            {
                                compareList.Add(new CompareListViewModel
                                {
                                    Url = compareSourceList.Url,
                                    Title = compareSourceList.Title,
                                    Id = compareSourceList.ListId,
                                    UniqueId = compareSourceList.ListUniqueId,
                                    JobId = compareSourceList.jobId,
                                    ParentWebUrl = compareSourceList.ParentWebUrl,
                                    ImageUrl = compareSourceList.ImageUrl
                                });
                            }
                        }
                        // For each target list flagged "Different", its source list is added once
                        // and the target row is added after it, so every source row comes before
                        // its targets.
                        if (this.tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Items))
                        {
                            foreach (Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList compareTargetList in items)
                            {
                                if (compareTargetList != null)
                                {
                                    if (compareTargetList.SourceList != null)
                                    {
                                        CompareListViewModel item = new CompareListViewModel
                                        {
                                            Url = compareTargetList.SourceList.Url,
                                            Title = compareTargetList.SourceList.Title,
                                            Id = compareTargetList.SourceList.ListId,
                                            JobId = compareTargetList.SourceList.jobId,
                                            UniqueId = compareTargetList.SourceList.ListUniqueId,
                                            ParentWebUrl = compareTargetList.SourceList.ParentWebUrl,
                                            ImageUrl = compareTargetList.SourceList.ImageUrl
                                        };
                                        // The CompareListView comparer keeps a source list from
                                        // being added again when several targets share it. Target
                                        // rows are added without this check.
                                        if (!compareList.Contains(item, compareListView))
                                        {
                                            compareList.Add(item);
                                        }
                                    }
                                    // Unlike the source row, the target row carries Difference and
                                    // Flag, which later decide the comma-split differences and the
                                    // red text.
                                    CompareListViewModel item2 = new CompareListViewModel
                                    {
                                        Url = compareTargetList.Url,
                                        Title = compareTargetList.Title,
                                        Id = compareTargetList.ListId,
                                        UniqueId = compareTargetList.ListUniqueId,
                                        ParentWebUrl = compareTargetList.ParentWebUrl,
                                        JobId = compareTargetList.jobId,
                                        Difference = compareTargetList.Difference,
                                        Flag = compareTargetList.Flag,
                                        ImageUrl = compareTargetList.ImageUrl
                                    };
                                    compareList.Add(item2);
                                }
                            }
                        }
                        // This branch does the same as the "Different" branch for targets flagged
                        // "Same", with its own comparer instance.
                        if (this.tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.SameItems))
                        {
                            foreach (Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList compareTargetList2 in targetItems)
                            {
                                if (compareTargetList2 != null)
                                {
                                    if (compareTargetList2.SourceList != null)
                                    {
                                        CompareListViewModel item3 = new CompareListViewModel
                                        {
                                            Url = compareTargetList2.SourceList.Url,
                                            Title = compareTargetList2.SourceList.Title,
                                            Id = compareTargetList2.SourceList.ListId,
                                            JobId = compareTargetList2.SourceList.jobId,
                                            UniqueId = compareTargetList2.SourceList.ListUniqueId,
                                            ParentWebUrl = compareTargetList2.SourceList.ParentWebUrl,
                                            ImageUrl = compareTargetList2.SourceList.ImageUrl
                                        };
                                        if (!compareList.Contains(item3, compareListView3))
                                        {
                                            compareList.Add(item3);
                                        }
                                    }
                                    CompareListViewModel item4 = new CompareListViewModel
                                    {
                                        Url = compareTargetList2.Url,
                                        Title = compareTargetList2.Title,
                                        Id = compareTargetList2.ListId,
                                        UniqueId = compareTargetList2.ListUniqueId,
                                        ParentWebUrl = compareTargetList2.ParentWebUrl,
                                        JobId = compareTargetList2.jobId,
                                        Difference = compareTargetList2.Difference,
                                        Flag = compareTargetList2.Flag,
                                        ImageUrl = compareTargetList2.ImageUrl
                                    };
                                    compareList.Add(item4);
                                }
                            }
                        }
                        // These target lists have no matching source list, so they are added
                        // without a paired source row.
                        if (this.tracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.ItemsCountsOnly))
                        {
                            foreach (Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetList compareTargetList3 in source3)
                            {
                                CompareListViewModel item5 = new CompareListViewModel
                                {
                                    Url = compareTargetList3.Url,
                                    Title = compareTargetList3.Title,
                                    Id = compareTargetList3.ListId,
                                    JobId = compareTargetList3.jobId,
                                    UniqueId = compareTargetList3.ListUniqueId,
                                    Flag = compareTargetList3.Flag,
                                    Difference = compareTargetList3.Difference,
                                    ParentWebUrl = compareTargetList3.ParentWebUrl,
                                    ImageUrl = compareTargetList3.ImageUrl
                                };
                                compareList.Add(item5);
                            }
                        }
                        // This collects the grouping keys. Each key later becomes at most one
                        // top-level grid node.
                        List<ListProperty> lstproperties = new List<ListProperty>();
                        // Distinct here uses CompareListViewModel's own equality, not the
                        // CompareListView comparer used above.
                        compareList = compareList.Distinct<CompareListViewModel>().AsEnumerable<CompareListViewModel>().ToList<CompareListViewModel>();
                        using (IEnumerator<CompareListViewModel> enumerator3 = compareList.Distinct<CompareListViewModel>().GetEnumerator())
                        {
                            while (enumerator3.MoveNext())
                            {
                                CompareListViewModel sitemodel = enumerator3.Current;
                                List<ListProperty> list2;
                                // With DifferentAgent, keys are the lists of compareDataModelList
                                // under the row's ParentWebUrl, carrying Title and the web URL.
                                // Otherwise keys are the lists whose SiteUrl equals the row's Url,
                                // carrying only ID.
                                if (this.tracker._agentType == AgentType.DifferentAgent)
                                {
                                    List<Pelvera.SPInsight.Core.Models.DataModels.List> listInformation = this.tracker.compareDataModelList;
                                    IEnumerable<Pelvera.SPInsight.Core.Models.DataModels.List> source6 = Enumerable.Where(listInformation, lst => lst.ParentWebUrl == sitemodel.ParentWebUrl);
                                    list2 = Enumerable.ToList(Enumerable.Select(source6, lst => new ListProperty
                                    {
                                        Title = lst.Title,
                                        Url = lst.ParentWebUrl
                                    }));
                                }
                                else
                                {
                                    List<Pelvera.SPInsight.Core.Models.DataModels.List> listInformation2 = this.tracker.compareDataModelList;
                                    // This matches lists by SiteUrl against the row's Url, not
                                    // against its ParentWebUrl as the DifferentAgent branch does.
                                    IEnumerable<Pelvera.SPInsight.Core.Models.DataModels.List> source7 = Enumerable.Where(listInformation2, lst => lst.SiteUrl == sitemodel.Url);
                                    list2 = Enumerable.ToList(Enumerable.Select(source7, lst => new ListProperty
                                    {
                                        Id = lst.ID
                                    }));
                                }
                                using (List<ListProperty>.Enumerator enumerator4 = list2.GetEnumerator())
                                {
                                    while (enumerator4.MoveNext())
                                    {
                                        ListProperty lstproperty = enumerator4.Current;
                                        // A key is added only if no key already collected matches
                                        // it. The match is by Title for DifferentAgent with List
                                        // scope in _settings[0], by Url for DifferentAgent with
                                        // any other scope, and by Id otherwise. For example, two
                                        // rows under the same web W with DifferentAgent and a
                                        // non-List scope each yield properties with Url W, so only
                                        // the first one survives.
                                        if (!(this.tracker._agentType == AgentType.DifferentAgent ? ((this.tracker._settings[0].Scope == Pelvera.SPInsight.Core.Scope.List) ? (Enumerable.Count<ListProperty>(Enumerable.Where<ListProperty>(lstproperties, (ListProperty lst) => lst.Title == lstproperty.Title)) > 0) : (Enumerable.Count<ListProperty>(Enumerable.Where<ListProperty>(lstproperties, (ListProperty lst) => lst.Url == lstproperty.Url)) > 0)) : (Enumerable.Count<ListProperty>(Enumerable.Where<ListProperty>(lstproperties, (ListProperty lst) => lst.Id == lstproperty.Id)) > 0)))
                                        {
                                            lstproperties.Add(lstproperty);
                                        }
                                    }
                                }
                            }
                        }
                        // The HashSet applies ListProperty's default equality on top of the
                        // matching above.
                        HashSet<ListProperty> hashSet = new HashSet<ListProperty>(lstproperties);
                        using (HashSet<ListProperty>.Enumerator enumerator5 = hashSet.GetEnumerator())
                        {
                            while (enumerator5.MoveNext())
                            {
                                ListProperty list = enumerator5.Current;
                                List<ComparisonDetails> listDetails = new List<ComparisonDetails>();
                                List<CompareListViewModel> list3;
                                // The rows that go under a key are chosen by the same agent and
                                // scope rules that built the keys.
                                if (this.tracker._agentType == AgentType.DifferentAgent)
                                {
                                    if (this.tracker._settings[0].Scope == Pelvera.SPInsight.Core.Scope.List)
                                    {
                                        List<CompareListViewModel> compareList2 = compareList;
                                        // For List scope, rows are matched where the row's Url
                                        // equals the key's Title.
                                        list3 = Enumerable.ToList<CompareListViewModel>(compareList2.Where(m => m.Url == list.Title).AsEnumerable<CompareListViewModel>());
                                    }
                                    else
                                    {
                                        List<CompareListViewModel> compareList3 = compareList;
                                        list3 = Enumerable.ToList<CompareListViewModel>(compareList3.Where(m => m.ParentWebUrl == list.Url).AsEnumerable<CompareListViewModel>());
                                    }
                                }
                                else
                                {
                                    List<CompareListViewModel> compareList4 = compareList;
                                    list3 = Enumerable.ToList<CompareListViewModel>(compareList4.Where(m => m.Id == list.Id).AsEnumerable<CompareListViewModel>());
                                }
                                // A key with no matching rows produces no node.
                                if (list3.Count > 0)
                                {
                                    TreeGridNode listNode = null;
                                    // This branch only runs if the grid reports cross-thread
                                    // access here. The node is then added through the WPF
                                    // dispatcher and the resulting operation is awaited before
                                    // listNode is used.
                                    if (this.tracker._treeGridView.InvokeRequired)
                                    {
                                        await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(delegate()
                                        {
                                            listNode = this.tracker._treeGridView.Nodes.Add("");
                                        }), new object[0]);
                                    }
                                    else
                                    {
                                        listNode = this.tracker._treeGridView.Nodes.Add("");
                                    }
                                    // Each row is placed in the column whose position in
                                    // nodeInfoList has the same JobId. For example, with
                                    // nodeInfoList jobs [A, B], a row of job B fills cell 1.
                                    foreach (CompareListViewModel compareList5 in list3)
                                    {
                                        int num = 0;
                                        // num counts every nodeInfoList entry, matched or not, so
                                        // it stays equal to the column index.
                                        foreach (Pelvera.SPInsight.Core.SPTreeNodeInformation spmgrTreeNode in this.tracker.nodeInfoList)
                                        {
                                            // Only the matching column receives the row's URL,
                                            // details and styling. Rows from the same job that
                                            // fall under one key overwrite each other's cell
                                            // value.
                                            if (compareList5.JobId == spmgrTreeNode.JobId)
                                            {
                                                ComparisonDetails comparisonDetails = new ComparisonDetails
                                                {
                                                    Type = Pelvera.SPInsight.Core.SPTreeNodeType.List,
                                                    UniqueId = compareList5.UniqueId,
                                                    JobId = compareList5.JobId
                                                };
                                                if (compareList5.Difference != null)
                                                {
                                                    // The stored Difference string is treated as a
                                                    // comma-separated list of the properties that
                                                    // differ.
                                                    comparisonDetails.differences = compareList5.Difference.Split(new char[]
                                                    {
                                                        ','
                                                    }).ToList<string>();
                                                }
                                                listDetails.Add(comparisonDetails);
                                                string url = compareList5.Url;
                                                // The image key is the file name of ImageUrl with
                                                // any query string removed. For example,
                                                // "images/list.png?v=2" becomes "list.png". The node
                                                // image is overwritten by each matching row, so the
                                                // last one wins.
                                                listNode.Image = this.tracker._imageList.Images[Enumerable.First<string>(Path.GetFileName(compareList5.ImageUrl).Split(new char[]
                                                {
                                                    '?'
                                                }))];
                                                // The tooltip is built from the ListInformation
                                                // entry whose ID equals this row's Url, as the site
                                                // URL, a slash, then the root folder. If no entry
                                                // matches, FirstOrDefault returns null and the
                                                // tooltip is left unset.
                                                var listUrl = Enumerable.Select(Enumerable.Where(this.tracker.compareDataModelList, (Pelvera.SPInsight.Core.Models.DataModels.List m) => m.ID == compareList5.Url), (Pelvera.SPInsight.Core.Models.DataModels.List m) => new { Url = m.SiteUrl + "/" + m.RootFolder }).FirstOrDefault();
                                                // Cells are indexed by num, so the node needs at
                                                // least as many cells as nodeInfoList has entries.
                                                DataGridViewCell cell = listNode.Cells[num];
                                                cell.Value = url;
                                                if (listUrl != null)
                                                {
                                                    cell.ToolTipText = listUrl.Url;
                                                }
                                                // A single "Different" row turns the text red for
                                                // the whole node, not just its cell.
                                                if (compareList5.Flag == "Different")
                                                {
                                                    listNode.DefaultCellStyle.ForeColor = Color.Red;
                                                }
                                            }
                                            // This check runs for every column. It hides a cell's
                                            // image when that cell's Value is null or the ""
                                            // literal, and shows it otherwise.
                                            TreeGridCell treeGridCell = listNode.Cells[num] as TreeGridCell;
                                            if (treeGridCell.Value != null && treeGridCell.Value != (object)"")
                                            {
                                                treeGridCell.ImageVisible = true;
                                            }
                                            else
                                            {
                                                treeGridCell.ImageVisible = false;
                                            }
                                            num++;
                                        }
                                    }
                                    List<ComparisonDetails> listDetails2 = listDetails;
                                    // The details are sorted by JobId and stored in the node's
                                    // Tag. Code that reads the Tag gets one ComparisonDetails per
                                    // matched row.
                                    listDetails = listDetails2.OrderBy(m => m.JobId).ToList<ComparisonDetails>();
                                    listNode.Tag = listDetails;
                                }
                            }
                        }
                    }
                    finally
                    {
                        // Disposing here releases the database connection whether the tree was
                        // built or an exception was thrown.
                        if (context != null)
                        {
                            context.Dispose();
                        }
                    }
                }
                catch (Exception obj)
                {
                    // The log entry names the tracker and the operation together with the
                    // exception. The grid keeps whatever nodes were added before the failure.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "ListTracker", new object[]
                    {
                        "TrackChanges()",
                        obj
                    });
                }
            }
        }
    }
}
