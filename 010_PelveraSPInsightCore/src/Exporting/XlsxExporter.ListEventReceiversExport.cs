/*
 * Exports event-receiver data for one job into xlsx sheets, reading through the shared dbContext
 * and filtering by the exporter's jobId, parentUniqueId and uniqueId fields. The plain export does
 * one of two things. With IsContainer set, it writes a summary page plus a receiver sheet for a
 * whole list. Otherwise it writes a transposed one-record summary page. The comparison export
 * instead reads ListForms in pages of 100 and builds either one sheet per distinct list or a
 * single sheet, storing each in sheetarray under its name.
 */
using DocumentFormat.OpenXml.Office2010.Excel;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        #region List Event Reciever 

        /// <summary>
        /// This method export the list event reciever  from database to xlsx file
        /// </summary>
        /// <param name="statisticsdictionary"></param>
        /// <param name="summarydictionary"></param>
        /// <returns></returns>
        public async Task ListEventRecieversExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            // Cancellation is checked only here at entry; after this the token is only passed on
            // to the sheet-building calls.
            if (cts.IsCancellationRequested)
                return;

            if (IsContainer)
            {
                // Container mode selects every receiver attached to the list identified by
                // parentUniqueId within this job; AsNoTracking keeps these read-only rows out of
                // the change tracker.
                var itemquery = dbContext.EventReceivers.AsNoTracking().Where(s => s.List.JobId == jobId && s.List.uniqueId == (int?)parentUniqueId);
                var itemlistdata = itemquery.AsEnumerable();
                // Select is deferred, so each enumeration of this sequence below, first Count and
                // then the sheet write, runs the database query again.
                var eventrecieverviewmembers = itemlistdata.Select(eventreciever => new EventReceiverViewModel(eventreciever));
                // Dictionary.Add throws if the caller's dictionary already holds either key, so a
                // dictionary without these entries is expected per call; the receiver count goes
                // under the label mapped to SPTreeNodeType.EventReciever.
                statisticsdictionary.Add("Statistics", 0);
                statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.EventReciever).FirstOrDefault().Value, eventrecieverviewmembers.Count());
                // The summary sheet is built first; the indicator's Message is wrapped as a status
                // callback only when an indicator exists, otherwise null is passed.
                CreateExcelDocument<EventReceiverViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? (Action<string>)(statusText => indicator.Message(statusText)) : null, cts, null);
                indicator?.Action("Summary Page Added");
                indicator?.OverallProgressValue(10);
                // Receivers go on a separate sheet, and progress jumps from 10 straight to 100
                // once it is written.
                UpdateExcelDifferentSheet("List Event Receivers", eventrecieverviewmembers, 2, cts, indicator != null ? (Action<string>)(statusText => indicator.Message(statusText)) : null, null);
                indicator?.OverallProgressValue(100);
                indicator?.Action("List Event Receivers Added");
                indicator?.Action("Export Completed");
            }
            else
            {
                // Non-container mode narrows to the single receiver whose uniqueId matches, inside
                // the same parent list.
                var itemquery = dbContext.EventReceivers.AsNoTracking().Where(s => s.List.JobId == jobId && s.List.uniqueId == (int?)parentUniqueId && s.uniqueId == (int?)uniqueId);
                var itemlistdata = itemquery.AsEnumerable();
                var eventrecieverviewmodels = itemlistdata.Select(s => new EventReceiverViewModel(s));
                // The results are transposed so a record's properties become rows, then read
                // through a DataTableReader to build the summary page.
                var dataTable = GenerateTransposedTable(eventrecieverviewmodels.ToList(), null);

                DataTableReader datatablereader = dataTable.CreateDataReader();

                await
                    CreateSummaryPage("List Forms", datatablereader, null, summarydictionary, cts,
                        indicator != null ? (Action<string>)(statusText => indicator.Message(statusText)) : null);
                indicator?.Action("List Event Receivers Added");
                indicator?.OverallProgressValue(100);
            }

        }
        /// <summary>
        /// /// This method export the list event reciever  from database to xlsx file for comparision
        /// </summary>
        /// <returns></returns>
        public async Task CompareListEventRecieverExport(CancellationToken cts)
        {
            if (cts.IsCancellationRequested)
                return;

            if (IsContainer)
            {
                // The container branch of the comparison reads ListForms, not receivers, matching
                // forms by job, parent list and uniqueId.
                var itemquery = dbContext.ListForms.AsNoTracking().Where(s => s.List.JobId == jobId && s.List.uniqueId == (int?)parentUniqueId && s.uniqueId == (int?)uniqueId);
                List<List> frmListData = new List<List>();
                var cntCnt = itemquery.Count();
                // Entity Framework needs OrderBy before Skip, and the fixed list-then-form order
                // keeps pages from overlapping; with 250 matches the loop fetches 100, 100 and 50
                // rows at i = 0, 100 and 200.
                for (int i = 0; i < cntCnt; i = i + 100)
                {
                    indicator.Message($"Getting list items");
                    var fIL = itemquery.OrderBy(s => s.List.uniqueId).ThenBy(s => s.uniqueId).Skip(i).Take(100).ToList();
                    frmListData.AddRange(fIL.Select(x => x.List));
                }
                // Several forms can share a list, so lists are grouped by uniqueId and the first
                // instance kept, giving one sheet per list.
                var finalfrmList = frmListData.GroupBy(s => s.uniqueId).Select(s => s.First());
                foreach (var finalfrm in finalfrmList)
                {

                    SheetData sheetData = new SheetData();
                    sheetData.Append(CreateRow(new List<string>() { "FormName", "EventReceivers" }, statusText => indicator.Message(statusText)));
                    // Unlike the outer query, this one ignores uniqueId and takes every form of
                    // the current list within the job.
                    var formItemQuery = dbContext.ListForms.AsNoTracking().Where(s => s.List.JobId == jobId && s.List.uniqueId == finalfrm.uniqueId);
                    List<ListForm> itemListData = new List<ListForm>();
                    var formItemcntCnt = formItemQuery.Count();
                    for (int i = 0; i < formItemcntCnt; i = i + 100)
                    {
                        indicator.Message($"Getting list form fields");
                        var fIL = formItemQuery.OrderBy(s => s.List.uniqueId).ThenBy(s => s.uniqueId).Skip(i).Take(100).ToList();
                        itemListData.AddRange(fIL);
                    }
                    foreach (var item in itemListData)
                    {

                        // Each row pairs the form title with its owning list title, under the
                        // FormName and EventReceivers headers.
                        sheetData.Append(CreateRow(new List<string>() { item.Title, item.List.Title }, statusText => indicator.Message(statusText)));

                    }
                    // The sheet is both named and keyed in sheetarray by the list title.
                    Sheet sheetnew = CreateSheet(sheetData, finalfrm.Title, statusText => indicator.Message(statusText));
                    sheetarray.Add(finalfrm.Title, sheetnew); indicator.Message("Processing...");
                }

            }
            else
            {
                // Outside container mode forms are matched only by job and uniqueId, whatever list
                // they belong to, and all of them land on one sheet named List Form.
                var formquery = dbContext.ListForms.AsNoTracking().Where(s => s.List.JobId == jobId && s.uniqueId == (int?)uniqueId);
                SheetData sheetData = new SheetData();
                sheetData.Append(CreateRow(new List<string>() { "FormName", "EventReceivers" }, statusText => indicator.Message(statusText)));
                List<ListForm> fieldList = new List<ListForm>();
                var formCnt = formquery.Count();
                // Same paging as above: ordered batches of 100 until formCnt rows have been read.
                for (int i = 0; i < formCnt; i = i + 100)
                {
                    indicator.Message($"Getting list form fields");
                    var fIL = formquery.OrderBy(s => s.List.uniqueId).ThenBy(s => s.uniqueId).Skip(i).Take(100).ToList();
                    fieldList.AddRange(fIL);
                }
                foreach (var item in fieldList)
                {
                    sheetData.Append(CreateRow(new List<string>() { item.Title, item.List.Title}, statusText => indicator.Message(statusText)));
                }
                // Written after all rows are appended, so the sheet holds the header plus one row
                // per matched form.
                Sheet sheet = CreateSheet(sheetData, "List Form", statusText => indicator.Message(statusText));
                sheetarray.Add("List Form", sheet);
                indicator.Message("Processing...");
            }

        }
        #endregion
    }
}
