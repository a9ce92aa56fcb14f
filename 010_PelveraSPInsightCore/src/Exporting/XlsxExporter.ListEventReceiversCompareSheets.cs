/*
 * Builds two compare worksheets for list event receivers from the compare tables in dbContext.
 * Source receivers, the targets matched to them, and targets with no source are flattened into one
 * list of CompareEventRecieverViewModel rows, with source rows marked by IsSource. Those rows are
 * grouped by list URL and then by column name. Each group writes a summary block with a status to
 * the "List Event Receivers" sheet, and then a block of stored EventReceiver records to the "List
 * Event Receiver Details" sheet under the next sheetId. Both passes walk the groups in the same
 * order, and CompareHyperlinks then joins the two sheets.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// used to create xlsx file
    /// </summary>
    public partial class XlsxExporter : IDisposable
    {
        #region Compare Export

        /// <summary>
        /// used to export compare event receiver
        /// </summary>
        /// <param name="cts">cancellation token</param>
        public async Task<int> CompareEventRecieverExport(CancellationToken cts)
        {
            List<Compare.DataModels.CompareSourceListEventReciever> sourcedata = new List<Compare.DataModels.CompareSourceListEventReciever>();

            // AsNoTracking reads the rows without change tracking, and the whole source table is
            // loaded into memory before any mapping starts.
            sourcedata = await dbContext.SourceListEventRecievers.AsNoTracking().ToListAsync();

            List<CompareEventRecieverViewModel> set1 = new List<CompareEventRecieverViewModel>();
            // Each source row is added to set1 directly before its own targets, so within set1 a
            // source always comes just ahead of the targets matched to it; the status check below
            // reads the second row of a group and depends on this order.
            foreach (var item in sourcedata)
            {
                //Source details
                CompareEventRecieverViewModel set = new CompareEventRecieverViewModel();
                set.ListId = item.ListId;
                set.ListName = item.ListName;
                set.ListUrl = item.ListUrl;
                set.ListUniqueId = item.ListUniqueId;
                set.ListEventRecieverId = item.ListEventRecieverId;
                set.ListEventRecieverName = item.ListEventRecieverName;
                set.ListEventRecieverUniqueId = item.ListEventRecieverUniqueId;
                set.ParentWebUrl = item.ParentWebUrl;
                set.ImageUrl = item.ImageUrl;
                set.JobId = item.jobId;
                set.IsSource = true;
                set1.Add(set);
                // A source with no target collection adds only its own row.
                if (item.TargetedListEventRecievers != null)
                {
                    foreach (var target in item.TargetedListEventRecievers.ToList())
                    {
                        CompareEventRecieverViewModel set2 = new CompareEventRecieverViewModel();
                        set2.ListId = target.ListId;
                        set2.ListName = target.ListName;
                        set2.ListUrl = target.ListUrl;
                        set2.ListUniqueId = target.ListUniqueId;
                        set2.ListEventRecieverId = target.ListEventRecieverId;
                        set2.ListEventRecieverName = target.ListEventRecieverName;
                        set2.ListEventRecieverUniqueId = target.ListEventRecieverUniqueId;
                        set2.JobId = target.jobId;
                        set2.Flag = target.Flag;
                        set2.Difference = target.Difference;
                        set2.ParentWebUrl = target.ParentWebUrl;
                        set2.ImageUrl = target.ImageUrl;
                        set2.IsSource = false;
                        set1.Add(set2);
                    }
                }
            }
            List<Compare.DataModels.CompareTargetListEventReciever> targetdata = new List<Compare.DataModels.CompareTargetListEventReciever>();

            // Only targets with no linked source are read here, because matched targets were
            // already added under their source; without this query, unmatched targets would never
            // reach the sheets.
            targetdata = await dbContext.TargetListEventRecievers.AsNoTracking().Where(m => m.SourceListEventReciever == null).ToListAsync();
            foreach (var target in targetdata.ToList())
            {
                CompareEventRecieverViewModel set3 = new CompareEventRecieverViewModel();
                set3.ListId = target.ListId;
                set3.ListName = target.ListName;
                set3.ListUrl = target.ListUrl;
                set3.ListUniqueId = target.ListUniqueId;
                set3.ListEventRecieverId = target.ListEventRecieverId;
                set3.ListEventRecieverName = target.ListEventRecieverName;
                set3.ListEventRecieverUniqueId = target.ListEventRecieverUniqueId;
                set3.JobId = target.jobId;
                set3.Flag = target.Flag;
                set3.Difference = target.Difference;
                set3.ParentWebUrl = target.ParentWebUrl;
                set3.ImageUrl = target.ImageUrl;
                set3.IsSource = false;
                set1.Add(set3);
            }

            //creating the sheet
            List<string> columns = new List<string>();
            // Distinct keeps the first-seen order of the URLs, and the same list drives both sheet
            // passes, so their groups line up one to one.
            List<string> listUrls = set1.Select(m => m.ListUrl).Distinct().ToList();
            bool listSheetStarted = false;
            bool detailsSheetStarted = false;

            foreach (var listUrl in listUrls)
            {
                // A null URL is skipped in both passes, which keeps the two passes in step.
                if (listUrl != null)
                {
                    // Each group is filtered again from the whole of set1, so its rows keep set1's
                    // source-then-target order.
                    var rows = set1.Where(m => m.ListUrl == listUrl);
                    columns = rows.Select(m => m.ColumnName).Distinct().ToList();

                    foreach (var column in columns)
                    {
                        // Rows whose column name is null or empty are never exported.
                        if (column != null && column != "")
                        {
                            List<string> status = new List<string>();
                            // This looks at the rows of the current list URL with the column
                            // name.
                            var column1 = set1.Where(m => m.ListUrl == listUrl && m.ColumnName == column).Select(m => m.IsSource).Distinct().ToList();
                            // differences and data use the same filter over set1, so index n in
                            // both lists refers to the same row.
                            var differences = set1.ToList().Where(m => m.ListUrl == listUrl && m.ColumnName == column).AsEnumerable().Select(m => m.Difference).ToList();
                            var data = set1.ToList().Where(m => m.ListUrl == listUrl && m.ColumnName == column).AsEnumerable().Select(m => new
                            {
                                Column = m.ColumnName,
                                Column1 = m.Column1,
                                Flag = m.Flag,
                            }).ToList();

                            //Create the sheet with only source values and hyper link
                            if (data.Count > 0)
                            {
                                // Take(0) gives an empty list typed to the anonymous row shape, so
                                // that a blank row of the same shape can be added to it.
                                var newdata = data.Take(0).ToList();
                                // Each conditional gives null on both branches, so the blank row
                                // has null in every field.
                                var dummy = new
                                {
                                    Column = (string)null,
                                    Column1 = data[0].Column1 == null ? data[0].Column1 : default(string),
                                    Flag = data[0].Flag == null ? data[0].Flag : default(string),
                                };
                                // A group that holds only target rows is cut down to a blank row
                                // followed by its first row, which moves the target into the
                                // second position; column1[0] always exists here, because data has
                                // at least one row.
                                if (column1.Count <= 1 && !column1[0])
                                {
                                    newdata.Add(dummy);
                                    newdata.Add(data[0]);
                                    data = newdata;
                                }
                                // The second row's Difference decides the status. For example, a
                                // source followed by a target whose Difference is "Name,Url"
                                // splits into 2 parts and gives "Different", while a null
                                // Difference gives "Same".
                                if (differences.Count > 1)
                                {
                                    if (differences[1] != null)
                                    {
                                        int differenceCount = differences[1].Split(',').ToArray().Count();
                                        if (differenceCount > 0)
                                        {
                                            status.Add("Different");
                                        }
                                        else
                                        {
                                            status.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        status.Add("Same");
                                    }
                                }
                                else
                                {
                                    // A group with a single row, such as a source with no targets,
                                    // is marked "Details".
                                    status.Add("Details");
                                }
                                // Only the first group written starts the
                                // sheet through UpdateCompareDifferentSheet. Every later group is
                                // appended through UpdateCompareSameSheet, so the loop order fixes
                                // the row order.
                                if (!listSheetStarted)
                                {
                                    // The progress callback is wrapped so that it reports under
                                    // this sheet's name, or it is passed as null when no indicator
                                    // is set.
                                    UpdateCompareDifferentSheet("List Event Receivers", sheetId, data, SheetType.Sublist, indicator != null ? (k) => indicator("List Event Receivers", k) : (System.Action<string>)null, cts, status, true, null);
                                    listSheetStarted = true;
                                }
                                else
                                {
                                    UpdateCompareSameSheet("List Event Receivers", sheetId, data, 1, indicator != null ? (k) => indicator("List Event Receivers", k) : (System.Action<string>)null, cts, status, true, null);
                                }

                            }
                        }
                    }

                }

            }
            // The details sheet takes the next sheet id, so it does not overwrite the summary
            // sheet.
            sheetId++;
            // This pass walks the same URLs and column names in the same order as the summary
            // pass, so block n here belongs to summary group n.
            foreach (var listUrl in listUrls)
            {
                if (listUrl != null)
                {
                    var rows = set1.Where(m => m.ListUrl == listUrl);
                    columns = rows.Select(m => m.ColumnName).Distinct().ToList();

                    foreach (var column in columns)
                    {
                        if (column != null && column != "")
                        {
                            var column1 = set1.Where(m => m.ListUrl == listUrl && m.ColumnName == column).Select(m => m.IsSource).Distinct().ToList();
                            // The group's rows are matched to stored receivers through
                            // ListEventRecieverUniqueId against uniqueId, with one database query
                            // for each group.
                            var eventRecieverIds = set1.Where(m => m.ListUrl == listUrl && m.ColumnName == column).Select(m => m.ListEventRecieverUniqueId).Distinct().ToList();
                            var sourceitems = await dbContext.EventReceivers.AsNoTracking().Where(m => eventRecieverIds.Contains(m.uniqueId)).ToListAsync();
                            // A group with no stored receiver still gets a blank block, so the
                            // blocks stay in step with the summary groups that CompareHyperlinks
                            // links by position.
                            if (sourceitems.Count == 0)
                                sourceitems.Add(new EventReceiver());

                            //Create the sheet with target details                           
                            if (sourceitems.Count > 0)
                            {
                                List<EventReceiver> newtargitems = new List<EventReceiver>();
                                EventReceiver dummytargetitem = new EventReceiver();
                                // A group that holds only targets gets the same reshaping as on
                                // the summary sheet, a blank receiver followed by the first one
                                // found, so the rows on both sheets keep the same layout.
                                if (column1.Count <= 1 && !column1[0])
                                {
                                    newtargitems.Add(dummytargetitem);
                                    newtargitems.Add(sourceitems[0]);
                                    sourceitems = newtargitems;
                                }
                                if (!detailsSheetStarted)
                                {
                                    // Each receiver is written through EventReceiverViewModel with
                                    // no status list, and false is passed where the summary sheet
                                    // passes true.
                                    UpdateCompareDifferentSheet("List Event Receiver Details", sheetId, sourceitems.Select(s => new EventReceiverViewModel(s)), SheetType.Sublist, indicator != null ? (k) => indicator("List Event Receiver Details", k) : (System.Action<string>)null, cts, null, false, null);
                                    detailsSheetStarted = true;
                                }
                                else
                                {
                                    UpdateCompareSameSheet("List Event Receiver Details", sheetId, sourceitems.Select(s => new EventReceiverViewModel(s)), 3, indicator != null ? (k) => indicator("List Event Receiver Details", k) : (System.Action<string>)null, cts, null, false, null);
                                }
                            }

                        }
                    }

                }
            }
            // The hyperlinks are added only after both sheets are complete, because they connect
            // summary groups to detail blocks by position.
            CompareHyperlinks("List Event Receivers", "List Event Receiver Details");
            // The returned id is the one used for the details sheet.
            return sheetId;
        }

        #endregion
    }
}
