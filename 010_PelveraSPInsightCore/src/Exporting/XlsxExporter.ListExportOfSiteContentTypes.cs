/*
 * Exports site content types stored for a job into an Excel workbook through the enclosing
 * exporter. ListExport takes one of two paths. When the exporter is a container, it writes a
 * summary page and then a "Site Content Types" sheet listing the parent web's content types.
 * Otherwise it transposes the one matching content type into a table and writes it as a summary
 * page. CompareListExport hands off to the exporter's ExportSiteContentTypes and logs any
 * exception instead of rethrowing it. Progress calls are made only when exporter.indicator is not
 * null.
 */
using System;
using System.Threading.Tasks;
using System.Collections.Generic;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

using System.Threading;
using System.Xml.Serialization;
using System.Data;
using System.Linq;
using DocumentFormat.OpenXml;
using System.Data.Entity;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        private partial class aw
        {
            /// <summary>
            /// this method is to include the site content types.
            /// </summary>
            /// <returns>Asynchronous </returns>
            public async Task ListExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
            {
                // Cancellation is checked only here; after this point the token is passed down to
                // the export calls.
                if (cts.IsCancellationRequested)
                {
                    return;
                }

                if (exporter.IsContainer)
                {
                    // The Where clause runs in the database, while AsEnumerable makes the
                    // Select(brs) projection run in memory. The result is deferred, so Count()
                    // below and the sheet writer each run the query again.
                    IEnumerable<ContentTypeViewModel> contentTypes = exporter.dbContext.SiteContentTypes.AsNoTracking()
                        .Where(s => s.Web.JobId == exporter.jobId && s.Web.uniqueId == exporter.parentUniqueId)
                        .AsEnumerable()
                        .Select(brs);

                    // Dictionary.Add throws if the key is already present, so the exporter's
                    // dictionary must not already hold "Statistics" or this node's name.
                    exporter.statisticsdictionary.Add("Statistics", 0);
                    // The key is the name of the first tree-node entry matching brt, and the value
                    // is the number of content types found.
                    exporter.statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(brt).FirstOrDefault().Value, contentTypes.Count());

                    // The parameter dictionaries, not the exporter's own statisticsdictionary, are
                    // passed here. A status callback is passed only when there is an indicator.
                    exporter.CreateExcelDocument<ContentTypeViewModel>("Summary", null, statisticsdictionary, summarydictionary, exporter.indicator != null ? new Action<string>(bru) : null, cts, null);
                    if (exporter.indicator != null)
                    {
                        exporter.indicator.Action("Summary Page Added");
                        exporter.indicator.OverallProgressValue(10);
                    }

                    // The content types go on sheet index 2, after the summary page. The reported
                    // progress jumps from 10 to 100 once this call returns.
                    exporter.UpdateExcelDifferentSheet<ContentTypeViewModel>("Site Content Types", contentTypes, 2, cts, exporter.indicator != null ? new Action<string>(brv) : null, null);
                    if (exporter.indicator != null)
                    {
                        exporter.indicator.OverallProgressValue(100);
                        exporter.indicator.Action("Site Content Types Added");
                        exporter.indicator.Action("Export Completed");
                    }
                    return;
                }

                // Compared with the container query, this one also filters on exporter.uniqueId,
                // so it normally yields the single selected content type.
                IEnumerable<ContentTypeViewModel> siteContentTypes = exporter.dbContext.SiteContentTypes.AsNoTracking()
                    .Where(s => s.Web.JobId == exporter.jobId && s.Web.uniqueId == exporter.parentUniqueId && s.uniqueId == exporter.uniqueId)
                    .AsEnumerable()
                    .Select(brw);

                exporter.statisticsdictionary.Add("Statistics", 0);
                // The transposed table turns the content type's properties into rows, and the
                // reader hands those rows to the summary page writer.
                DataTable table = exporter.GenerateTransposedTable<ContentTypeViewModel>(siteContentTypes.ToList(), null);
                DataTableReader reader = table.CreateDataReader();

                await exporter.CreateSummaryPage("Site Content Types", reader, null, summarydictionary, cts, exporter.indicator != null ? new Action<string>(brx) : null);
                if (exporter.indicator != null)
                {
                    exporter.indicator.Action("Site Content Types Added");
                    exporter.indicator.OverallProgressValue(100);
                }
            }

            /// <summary>
            /// this method is to export the site content types for comparison.
            /// </summary>
            /// <returns>Asynchronous that include the site content types and exports it</returns>
            public async Task CompareListExport(CancellationToken cts)
            {
                try
                {
                    // The context is disposed when this block ends, including on an early return.
                    using (SharePointContext context = new SharePointContext(exporter.connectionString))
                    {
                        if (cts.IsCancellationRequested)
                        {
                            return;
                        }

                        int sheetIndex = 2;
                        if (exporter.indicator != null)
                        {
                            exporter.indicator.Action("Export Started");
                            exporter.indicator.OverallProgressValue(20);
                        }

                        // The exporter's ExportSiteContentTypes writes the content types starting
                        // at sheetIndex 2. Progress goes from 20 to 70 around this call.
                        await exporter.ExportSiteContentTypes(cts, sheetIndex);
                        // The exporter's hyperlinkReferences collection is emptied once the sheet
                        // has been written.
                        exporter.hyperlinkReferences.Clear();
                        if (exporter.indicator != null)
                        {
                            exporter.indicator.Action("Site Content Types Added");
                            exporter.indicator.OverallProgressValue(70);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Every exception is logged and swallowed, so the returned task completes
                    // normally even when the export fails.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
                }
            }
        }
    }
}
