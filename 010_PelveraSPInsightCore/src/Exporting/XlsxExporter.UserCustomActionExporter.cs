/*
 * Exports the user custom actions of one list into an Excel workbook, working through the shared
 * state of the enclosing XlsxExporter: its dbContext, jobId, parentUniqueId, statistics and
 * tree-node label dictionaries, and its optional progress indicator. For a container exporter,
 * ExportListUserCustomActions writes a Summary sheet with the row count and then a separate sheet
 * of the rows. Otherwise it transposes the rows into a table and writes them as one summary page.
 * CreateSummaryPage instead hands the work to the exporter's own export method with object type 2
 * and logs any failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Entity;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using A = DocumentFormat.OpenXml.Drawing;
using X = DocumentFormat.OpenXml.Office2010.Excel;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Data.OleDb;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Keeps only a reference to its owning exporter, so every query, sheet write and progress
        /// report goes through that exporter's fields.
        /// </summary>
        private class UserCustomActionExporter
        {
            private XlsxExporter exporter;

            public UserCustomActionExporter(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }

            public async Task ExportListUserCustomActions(Dictionary<string, int?> statisticsdictionary,
                Dictionary<string, string> summarydictionary, CancellationToken cts)
            {
                // Cancellation is checked only here; after this point the token is just passed
                // down to the sheet writers.
                if (cts.IsCancellationRequested)
                    return;

                if (exporter.IsContainer)
                {
                    //Export Statistics
                    var listUserCustomActions = exporter.dbContext.UserCustomActions.AsNoTracking().Where(s => s.List.JobId == exporter.jobId && s.List.uniqueId == exporter.parentUniqueId).AsEnumerable().Select( s=> new UserCustomActionViewModel(s));

                    // The deferred query above is run by Count() below and enumerated again by
                    // UpdateExcelDifferentSheet, so the rows are read from the database twice. The
                    // counts go into the exporter's own statistics dictionary, while
                    // CreateExcelDocument receives the statisticsdictionary argument.
                    exporter.statisticsdictionary.Add("Statistics",0);
                    // Dictionary.Add throws on a duplicate key, so this runs only once per
                    // statistics dictionary. If no UserCustomAction node is mapped, FirstOrDefault
                    // gives a null key and Add throws.
                    exporter.statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.UserCustomAction).FirstOrDefault().Value, listUserCustomActions.Count());

                    exporter.CreateExcelDocument<UserCustomActionViewModel>("Summary", null, statisticsdictionary, summarydictionary,
                        exporter.indicator != null ? (Action<string>)((statusText) => exporter.indicator.Message(statusText)) : null, cts);

                    // The indicator is used here only when set, as the callbacks above allow for it
                    // being null.
                    exporter.indicator?.Action("Summary Page Added");
                    //Export ListUserCustomActions
                    exporter.indicator?.OverallProgressValue(10);

                    // The rows go to their own sheet with object type 2 after progress is set to
                    // 10. The return then skips the transposed single-page export below.
                    exporter.UpdateExcelDifferentSheet("List User Customer Action", listUserCustomActions, 2, cts,
                        exporter.indicator != null ? (Action<string>)((statusText) => exporter.indicator.Message(statusText)) : null);

                    exporter.indicator?.OverallProgressValue(100);
                    exporter.indicator?.Action("List User Customer Action Added");
                    exporter.indicator?.Action("Export Completed");
                    return;
                }

                // This is the non-container path. ToList materialises the rows,
                // GenerateTransposedTable turns them into a DataTable, and CreateSummaryPage
                // consumes it as one page through a DataReader.
                var userCustomActions = exporter.dbContext.UserCustomActions.AsNoTracking().Where(s => s.List.JobId == exporter.jobId && s.List.uniqueId == exporter.parentUniqueId).AsEnumerable().Select(s => new UserCustomActionViewModel(s));
                var userCustomActionsTable = exporter.GenerateTransposedTable(userCustomActions.ToList(), null);
                var dataReader = userCustomActionsTable.CreateDataReader();

                await exporter.CreateSummaryPage("List User Customer Action", dataReader, null, summarydictionary, cts,
                    exporter.indicator != null ? (Action<string>)((statusText) => exporter.indicator.Message(statusText)) : null);

                exporter.indicator?.Action("List User Customer Action Added");
                exporter.indicator?.OverallProgressValue(100);
            }

            /// <summary>
            /// Exceptions from the export are written to the error log and not rethrown, so the
            /// returned task completes normally on failure.
            /// </summary>
            public async Task CreateSummaryPage(CancellationToken cts)
            {
                try
                {
                    using (var ctx = new SharePointContext(exporter.connectionString))
                    {
                        if (cts.IsCancellationRequested)
                            return;

                        // Object type 2 is the same value the container path passes for user
                        // custom action rows.
                        var objectType = 2;

                        await exporter.ExportListUserCustomActions(cts, objectType);
                    }
                }
                catch (Exception e)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", e);
                }
            }
        }
    }
}
