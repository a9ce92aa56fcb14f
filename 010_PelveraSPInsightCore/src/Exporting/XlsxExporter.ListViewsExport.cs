/*
 * Writes Excel exports of a list's event receivers and list views for the current job and parent
 * list. Rows are read without change tracking and wrapped in view models. In container mode the
 * methods add two statistics entries, write a Summary workbook and then a data sheet, reporting
 * progress at 10 and 100. Otherwise the rows are transposed into a table and written through
 * CreateSummaryPage. The compare methods write rows already held in compareListViewViewModel, or
 * delegate to ExportListEventRecievers.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.Data;
using System.Windows.Forms;
using System.Data.Entity;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {

		#region List Event Receivers Export
        /// <summary>
        /// Cancellation is checked only once at entry; after that the token is passed to each
        /// writer so they can stop partway through.
        /// </summary>
        async Task ExportListViews(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
        {


            if (!cts.IsCancellationRequested)
            {

                    if (this.IsContainer)

                    {
                        // AsNoTracking keeps these read-only rows out of the context's change
                        // tracker, and the filter selects receivers whose list belongs to this job
                        // and has the parent's unique id.
                        var eventReceivers = from c in this.dbContext.EventReceivers.AsNoTracking() where c.List.JobId == this.jobId && c.List.uniqueId == this.parentUniqueId select c;
                        // AsEnumerable moves the rest of the pipeline into memory so the view
                        // model constructor runs on loaded entities rather than being translated
                        // to SQL; the result is lazy, so Count and the sheet writer each enumerate
                        // it again.
                        var items = eventReceivers.AsEnumerable().Select(eventreceiver => new EventReceiverViewModel(eventreceiver));

                        // Dictionary.Add throws on a duplicate key, so this path expects the
                        // dictionary not to hold "Statistics" or the receiver label yet.
                        this.statisticsdictionary.Add("Statistics", 0);
                        // The label is whatever value sptreeNodedictionary maps to the
                        // EventReceiver node type, and its count is the number of receivers found.
                        this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.EventReceiver).FirstOrDefault().Value, items.Count());

                        this.CreateExcelDocument<EventReceiverViewModel>("Summary", null, statisticsdictionary: statisticsdictionary, summarydictionary: summarydictionary, shownotification: indicator != null ? new Action<string>((statusText) => indicator.Message(statusText)) : null, cts: cts, exportEvent: null);
                        indicator?.Action("Summary Page Added");
                        indicator?.OverallProgressValue(10);

						 // The data sheet is written after the Summary document exists, and the
						 // progress bar then jumps from 10 straight to 100.
						 this.UpdateExcelDifferentSheet<EventReceiverViewModel>("List Event Recievers", items, 2, cts, indicator != null ? new Action<string>((statusText) => indicator.Message(statusText)) : null, exportEvent: null);
                        indicator?.OverallProgressValue(100);
                        indicator?.Action("List Event Recievers Added");
                        indicator?.Action("Export Completed");
                    }
                    else
                    {
                        // Same query as the container branch; here the receivers end up on a
                        // summary page instead of their own sheet.
                        var eventReceivers = from c in this.dbContext.EventReceivers.AsNoTracking() where c.List.JobId == this.jobId && c.List.uniqueId == this.parentUniqueId select c;
                        var items = eventReceivers.AsEnumerable().Select(eventreceiver => new EventReceiverViewModel(eventreceiver));

                        // The whole sequence is materialized with ToList before it is transposed,
                        // and the table is read back through a DataTableReader for
                        // CreateSummaryPage.
                        var dataTable = this.GenerateTransposedTable<EventReceiverViewModel>(items.ToList(), null);
                        var dataReader = dataTable.CreateDataReader();

                        await this.CreateSummaryPage("List Event Recievers", dataReader, statisticsDict: null, summaryDict: summarydictionary, cts: cts, shownotification: indicator != null ? new Action<string>((statusText) => indicator.Message(statusText)) : null);

                        indicator?.Action("List Event Recievers Added");
                        indicator?.OverallProgressValue(100);

                    }

                
            };

           
        }
        #endregion

		#region Compare SharePoint Event Receiver to Excel


        /// <summary>
        /// Opens its own SharePointContext from connectionString for the length of the call; any
        /// exception is written to the error log and not rethrown, so callers see the call finish
        /// normally.
        /// </summary>
        async Task CompareListColumnExport(CancellationToken cts)
        {


            using (var dbcontext = new SharePointContext(this.connectionString))
            {
                try
                {
                    if (!cts.IsCancellationRequested)
                    {
						
                        // The value 2 is handed to ExportListEventRecievers as its exportEvent
                        // argument.
                        int exportEvent = 2;


                        await this.ExportListEventRecievers(cts, exportEvent);                       


                    }
                }

                catch (Exception ex)
                {

                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);



                }

            }
        }
        #endregion




		   /// <summary>
		   /// Same flow as ExportListViews but for list views, and the filter casts parentUniqueId
		   /// to int? so it can be compared with the list's nullable uniqueId.
		   /// </summary>
		   async Task ListViewsExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary,CancellationToken cts)
        {


            if (!cts.IsCancellationRequested)
            {


                if (this.IsContainer)

                {
                    var listView = from c in this.dbContext.ListViews.AsNoTracking() where c.List.JobId == this.jobId && c.List.uniqueId == (int?)this.parentUniqueId select c;
                    var listViewViewModel = listView.AsEnumerable().Select(listview => new ListViewViewModel(listview));

                    this.statisticsdictionary.Add("Statistics", 0);
                    // Keyed by the label mapped to the ListView node type, with the number of
                    // views as its value.
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListView).FirstOrDefault().Value, listViewViewModel.Count());

                    this.CreateExcelDocument<ListViewViewModel>("Summary", null, statisticsdictionary: statisticsdictionary, summarydictionary: summarydictionary, shownotification: indicator != null ? new Action<string>((statusText) => indicator.Message(statusText)) : null, cts: cts, exportEvent: null);
                    indicator?.Action("Summary Page Added");
                    indicator?.OverallProgressValue(10);

                    // Writes the "List Views" sheet from the same lazy sequence that was counted
                    // above, so the query runs a second time.
                    this.UpdateExcelDifferentSheet<ListViewViewModel>("List Views", listViewViewModel, 2, cts, indicator != null ? new Action<string>((statusText) => indicator.Message(statusText)) : null, exportEvent: null);
                    indicator?.OverallProgressValue(100);
                    indicator?.Action("List Views Added");
                    indicator?.Action("Export Completed");
                }
                else
                {
                    var listView = from c in this.dbContext.ListViews.AsNoTracking() where c.List.JobId == this.jobId && c.List.uniqueId == (int?)this.parentUniqueId select c;
                    var listViewViewModel = listView.AsEnumerable().Select(listview => new ListViewViewModel(listview));

                    // Non-container mode gives no statistics, only the summary dictionary next to
                    // the transposed view rows.
                    var dataTable = this.GenerateTransposedTable<ListViewViewModel>(listViewViewModel.ToList(), null);
                    var dataReader = dataTable.CreateDataReader();

                    await this.CreateSummaryPage("List Views", dataReader, statisticsDict: null, summaryDict: summarydictionary, cts: cts, shownotification: indicator != null ? new Action<string>((statusText) => indicator.Message(statusText)) : null);

                    indicator?.Action("List Views Added");
                    indicator?.OverallProgressValue(100);


                }

                
            };

           
        }

        /// <summary>
        /// Writes the rows already held in compareListViewViewModel rather than running a new
        /// query.
        /// </summary>
        async Task CompareListViewsExport(CancellationToken cts)
        {



            if (!cts.IsCancellationRequested)
            {



                if (indicator != null)
                {
                    indicator.Action("Progress bar picks up from here");
                    // The notification callback ignores the status text it receives and sets
                    // progress to 95 and then 100 on every call, so repeated messages leave the
                    // bar at 100.
                    this.UpdateExcelDifferentSheet<ListViewViewModel>("List Views", compareListViewViewModel, 2, cts, (s) =>
                    {
							indicator.OverallProgressValue(95);
	                        indicator.Action("List Views Added");
	
	                        indicator.OverallProgressValue(100);
	                        indicator.Action("Export Completed");
                    },exportEvent:null);
                }
                else
                {
					
					// Without an indicator the compared views are transposed and written through
					// CreateSummaryPage with neither statistics nor summary data.
					var dataTable = this.GenerateTransposedTable<ListViewViewModel>(compareListViewViewModel.ToList(), null);
					var dataReader = dataTable.CreateDataReader();
					
					await this.CreateSummaryPage("List Views", dataReader, statisticsDict: null, summaryDict: null, cts: cts, shownotification: (s) =>
                    {
                        indicator.Action("List Views Added");
                        indicator.OverallProgressValue(99);
                        indicator.OverallProgressValue(100);
                        indicator.Action("Export Completed");
                    });
                    

                }


               

            };

           
        }
    }
}
