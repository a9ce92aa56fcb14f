/*
 * Builds the list-view comparison part of a workbook export from the compare tables in dbContext.
 * It flattens each source list view and its matched targets, plus any targets with no source, into
 * one row list, then groups those rows by list URL and view URL. A first pass writes one block per
 * view onto the "List Views" summary sheet with a Different, Same or Details flag. A second pass
 * loads each view's stored ListView records onto the "List View Details" sheet at the next sheet
 * id, and then the two sheets are linked.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.Data.Entity;
using SPField = Pelvera.SPInsight.Core.Models.DataModels.SPField;
using ListView = Pelvera.SPInsight.Core.Models.DataModels.ListView;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Writes the summary sheet at sheetId and the details sheet at sheetId + 1, then returns
        /// sheetId + 1 for the caller to continue from; for example, an input of 4 fills sheets 4
        /// and 5 and returns 5.
        /// </summary>
        private async Task<int> ExportListViewComparisonAsync(int sheetId, CancellationTokenSource cts)
        {
            List<CompareSourceListView> sourceListViews = new List<CompareSourceListView>();
            List<CompareListViewViewModel> listViewViewModel = new List<CompareListViewViewModel>();
            // Rows are read with AsNoTracking, so nothing here is written back to the context.
            sourceListViews = await dbContext.SourceListViews.AsNoTracking().ToListAsync();
            foreach (var item in sourceListViews)
            {
                var listView = new CompareListViewViewModel();
                listView.ListId = item.ListId;
                listView.ListName = item.ListName;
                listView.ListUrl = item.ListUrl;
                listView.ListUniqueId = item.ListUniqueId;
                listView.ListViewId = item.ListViewId;
                listView.ListViewUrl = item.ListViewUrl;
                listView.ListViewUniqueId = item.ListViewUniqueId;
                listView.ParentWebUrl = item.ParentWebUrl;
                listView.ImageUrl = item.ImageUrl;
                listView.JobId = item.jobId;
                // Each source row is added before its own targets, so within one view URL the
                // source comes first and the flag logic below can treat index 1 as the first
                // target.
                listView.IsSource = true;
             
                listViewViewModel.Add(listView);
                // TargetedListViews may be null, in which case only the source row is added.
                if (item.TargetedListViews != null)
                {
                    foreach (var target in item.TargetedListViews.ToList())
                    {
                        var listview = new CompareListViewViewModel();
                        listview.ListId = target.ListId;
                        listview.ListName = target.ListName;
                        listview.ListUrl = target.ListUrl;
                        listview.ListUniqueId = target.ListUniqueId;
                        listview.ListViewId = target.ListViewId;
                        listview.ListViewUrl = target.ListViewUrl;
                        listview.ListViewUniqueId = target.ListViewUniqueId;
                        listview.JobId = target.jobId;
                        listview.Flag = target.Flag;
                        listview.Difference = target.Difference;
                        listview.ParentWebUrl = target.ParentWebUrl;
                        listview.ImageUrl = target.ImageUrl;
                        listview.IsSource = false;
                        listViewViewModel.Add(listview);
                    }
                }

            }

            //unmatched
                    var targetListViewUnMatched  = new List<CompareTargetListView>();

                    // Targets whose SourceListView is null have no source to pair with; they are
                    // appended after every source group as target-only rows.
                    targetListViewUnMatched = await dbContext.TargetListViews
                        .AsNoTracking().Where(m=>m.SourceListView == null)
                        .ToListAsync();
               
                    foreach (var item in targetListViewUnMatched.ToList())
                    {
                        var listView = new CompareListViewViewModel();
                        listView.ListId = item.ListId;
                        listView.ListName = item.ListName;
                        listView.ListUrl = item.ListUrl;
                        listView.ListUniqueId = item.ListUniqueId;
                        listView.ListViewId = item.ListViewId;
                        listView.ListViewUrl = item.ListViewUrl;
                        listView.ListViewUniqueId = item.ListViewUniqueId;
                        listView.JobId = item.jobId;
                        listView.Flag = item.Flag;
                        listView.Difference = item.Difference;
                        listView.ParentWebUrl = item.ParentWebUrl;
                        listView.ImageUrl = item.ImageUrl;
                        listView.IsSource = false;
                        listViewViewModel.Add(listView);
                    }

            var listViewUrl = new List<string>();
            bool summarySheetCreated = false;
            // Distinct keeps first-seen order, so lists appear on the sheet in the order they were
            // gathered above: sources with their targets first, then unmatched targets.
            var list1 = listViewViewModel.Select(a => a.ListUrl).Distinct().ToList();
            foreach (var list in list1)
            {

                // A null list URL is skipped, so rows without a list URL are never exported.
                if (list != null)
                {
                    listViewUrl = listViewViewModel.Where(a => a.ListUrl == list).Select(m => m.ListViewUrl).Distinct().ToList();
                    foreach(var listView in listViewUrl)
                    {
                        // Empty and null view URLs are skipped in both passes, so such rows are
                        // never written.
                        if (listView != "" && listView != null)
                        {
                            var flag = new List<string>();
                            // isSource holds the distinct IsSource values among all rows sharing
                            // this view URL. It is never empty, because the URL came from at least
                            // one row, so index 0 is always valid.
                            var isSource = listViewViewModel.Where(a => a.ListViewUrl == listView).Select(m => m.IsSource).Distinct().ToList();
                            var listViewViewModel1 = listViewViewModel.ToList();
                            // pList keeps the Difference values in row order, so with a source
                            // present pList[1] is the first target's Difference.
                            var pList = listViewViewModel1.Where(a => a.ListViewUrl == listView).AsEnumerable().Select(m => m.Difference).ToList();
                            var listViewViewModel2 = listViewViewModel.ToList();
                            var listviewSource = listViewViewModel2.Where(a => a.ListViewUrl == listView).AsEnumerable().ToList();
                            // Each row is converted to a ListViewHeaderItem, which is the shape
                            // the sheet writers take.
                            var gListViewViewModelData = listviewSource.Select(CompareListViewViewModel.Mapper.Map).ToList();
               
                                if (gListViewViewModelData.Count > 0)
                                {
                                    List<ListViewHeaderItem> gListViewViewModelData1 = new List<ListViewHeaderItem>();
                                    ListViewHeaderItem dd = new ListViewHeaderItem();
                                    // When every row for this URL is a target, an empty header
                                    // item is placed first and only the first target follows it.
                                    // The target therefore sits where a source would, next to a
                                    // blank source slot.
                                    if (isSource.Count <= 1 && isSource[0] == false)
                                    {
                                        gListViewViewModelData1.Add(dd);
                                        gListViewViewModelData1.Add(gListViewViewModelData[0]);
                                        gListViewViewModelData = gListViewViewModelData1;
                                    }

                                    // With a single row for this URL, whether it is a lone source
                                    // or a lone unmatched target, the flag is "Details". pList is
                                    // taken before the placeholder is added, so the placeholder
                                    // does not count.
                                    if (pList.Count > 1)
                                    {
                                        // For example, rows [source, target with Difference
                                        // "Title,Sort"] give pList.Count 2 and a non-null
                                        // pList[1], which leads to "Different". A null Difference
                                        // on the target leads to "Same".
                                        if (pList[1] != null)
                                        {
                                            int countParts = pList[1].Split(',').ToArray().Count();
                                            if (countParts > 0)
                                            {
                                                flag.Add("Different");
                                            }
                                            else
                                            {
                                                flag.Add("Same");
                                            }
                                        }
                                        else
                                        {
                                            flag.Add("Same");
                                        }

                                    }
                                    else
                                    {
                                        flag.Add("Details");
                                    }


                                    // The first view written goes through
                                    // UpdateCompareDifferentSheet. Every later view goes through
                                    // UpdateCompareSameSheet onto the same sheetId. Reordering
                                    // list1 or listViewUrl changes which view does this.
                                    if (!summarySheetCreated)
                                    {
                                        summarySheetCreated = true;
                                        // The progress callback ignores its string argument and
                                        // reports a fixed message, and it is null when there is no
                                        // indicator.
                                        UpdateCompareDifferentSheet("List Views", sheetId, gListViewViewModelData, SheetType.Comparison, (indicator == null ? (Action<string>)null : new Action<string>((string m) => indicator.ReportIndicatorAsync("Exporting List Views Comparison.."))), cts, flag, true);
                                    }
                                    else
                                    {
                                        UpdateCompareSameSheet("List Views", sheetId, gListViewViewModelData, 1, (indicator == null ? (Action<string>)null : new Action<string>((string m) => indicator.ReportIndicatorAsync("Exporting List Views Comparison.."))), cts, flag, true);
                                    }
                                }
                                

                        }


                    }
                 
                }
            }
            // The details pass writes to the sheet after the summary, and this incremented value
            // is the one the method returns.
            sheetId++;
            bool detailsSheetCreated = false;
            foreach (var list in list1)
            {

                if (list != null)
                {
                    listViewUrl = listViewViewModel.Where(a => a.ListUrl == list).Select(m => m.ListViewUrl).Distinct().ToList();

                    foreach (var listView in listViewUrl)
                    {
                        if (listView != "" && listView != null)
                        {
                            // isSource is rebuilt here in the same way as in the first pass, so
                            // the placeholder rule below matches the summary sheet.
                            var isSource = listViewViewModel.Where(a => a.ListViewUrl == listView).Select(m => m.IsSource).Distinct().ToList();
                            // The unique ids of every row with this view URL select the stored
                            // ListView records, using one database query for each view URL.
                            var listViewsUniqueId = listViewViewModel.Where(a => a.ListViewUrl == listView).Select(m => m.ListViewUniqueId).Distinct().ToList();
                            var lvData = await dbContext.ListViews.AsNoTracking().Where(m => listViewsUniqueId.Contains(m.uniqueId)).ToListAsync();
                            // A view with no stored ListView record is left off the details sheet,
                            // although it may still have been written to the summary.
                            if (lvData.Count > 0)
                            {
                                List<ListView> lvData1 = new List<ListView>();
                                ListView dd1 = new ListView();

                                // Target-only views get an empty ListView placed first with only
                                // the first record after it, matching the blank source slot on the
                                // summary sheet.
                                if (isSource.Count <= 1 && isSource[0] == false)
                                {
                                    lvData1.Add(dd1);
                                    lvData1.Add(lvData[0]);
                                    lvData = lvData1;
                                }

                                // Mirrors the summary pass. The first view written calls
                                // UpdateCompareDifferentSheet, and the rest append with
                                // UpdateCompareSameSheet.
                                if (!detailsSheetCreated)
                                {
                                    detailsSheetCreated = true;
                                    // No flag list is passed here and the last argument is false,
                                    // while the summary pass passes both a flag and true.
                                    UpdateCompareDifferentSheet("List View Details", sheetId, lvData.Select(ListViewViewModel.Mapper.Map), SheetType.Comparison, (indicator == null ? (Action<string>)null : new Action<string>((string m) => indicator.ReportIndicatorAsync("Exporting List Views Comparison.."))), cts, null, false);
                                }
                                else
                                {
                                    UpdateCompareSameSheet("List View Details", sheetId, lvData.Select(ListViewViewModel.Mapper.Map), 3, (indicator == null ? (Action<string>)null : new Action<string>((string m) => indicator.ReportIndicatorAsync("Exporting List Views Comparison.."))), cts, null, false);
                                }
                            }
                        }


                    }
                }
            }
        //List Views
        CompareHyperlinks("List Views", "List View Details");
            return sheetId;
        }
    }

}
