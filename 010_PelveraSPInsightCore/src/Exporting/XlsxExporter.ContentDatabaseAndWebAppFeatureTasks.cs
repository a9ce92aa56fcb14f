/*
 * Exports rows from the owning exporter's database context to a spreadsheet, with one nested task
 * for content databases and one for web-application features. Each task keeps a reference to its
 * XlsxExporter and reads that exporter's dbContext, jobId, uniqueId, IsContainer, indicator and
 * sptreeNodedictionary. When IsContainer is true, a task first writes a "Summary" workbook with
 * statistic counts, then calls UpdateExcelDifferentSheet with the rows. Otherwise it loads the
 * rows into a DataTable and writes them as a single summary page. Progress and status text go to
 * the indicator only when one is set.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Wie = Pelvera.SPInsight.Core.Models.DataModels.WebApplicationFeature;
using OxSs = DocumentFormat.OpenXml.Spreadsheet;
using System.ComponentModel.DataAnnotations;
using System.Data.Entity;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        private class ContentDatabaseExportTask
        {
            /// <summary>
            /// Owning exporter; all queries, helpers and progress reporting go through it.
            /// </summary>
            private XlsxExporter exporter;

            public ContentDatabaseExportTask(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }

            async public Task ContentDataBaseExport(Dictionary<string, int?> statisticsdictionary, 
                                                    Dictionary<string, string> summarydictionary, CancellationToken cts)
            {
                
                // Cancellation is checked only here; after that the token is only passed on to the
                // helpers.
                if (!cts.IsCancellationRequested)
                {
                    if (exporter.IsContainer)
                    {
                        // AsNoTracking keeps the read-only rows out of the change tracker.
                        // AsEnumerable runs the Where filter in the database, while the
                        // ContentDBViewModel constructor runs in memory. The result is deferred,
                        // so each enumeration runs the query again.
                        var contentDbs =
                            exporter.dbContext.ContentDatabases.AsNoTracking().Where(s => s.WebApplication.JobId == exporter.jobId && s.WebApplication.uniqueId == exporter.uniqueId)
                            .AsEnumerable().Select(contentdb => new ContentDBViewModel(contentdb));
                        // This writes to the exporter's own statisticsdictionary, not to the
                        // parameter passed to CreateExcelDocument below. Dictionary.Add throws
                        // ArgumentException if "Statistics" is already present.
                        exporter.statisticsdictionary.Add("Statistics", 0);
                        // Count() runs the query once here. If the tree-node dictionary has no
                        // ContentDatabase entry, FirstOrDefault returns a default pair whose null
                        // Value makes Add throw ArgumentNullException.
                        exporter.statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ContentDatabase).FirstOrDefault().Value, contentDbs.Count());

                        // The status callback is null when there is no indicator, so the helper
                        // receives no message target rather than a lambda that dereferences null.
                        exporter.CreateExcelDocument<ContentDBViewModel>("Summary", null, statisticsdictionary, summarydictionary,
                            (exporter.indicator != null) ? (statusText) => { exporter.indicator.Message(statusText); } : (Action<String>)null, cts,null);



                        if (exporter.indicator != null)
                        {
                            exporter.indicator.Action("Summary Page Added");

                            // Progress reaches 10 after the summary and 100 once the data sheet is
                            // added in this branch.
                            exporter.indicator.OverallProgressValue(10);
                        }

                         // Passing contentDbs rather than a list means the query runs again if
                         // this helper enumerates it.
                         exporter.UpdateExcelDifferentSheet("Content DataBases", contentDbs, 2, cts,
                             (exporter.indicator != null) ? (statusText) => { exporter.indicator.Message(statusText); } : (Action<String>)null,null);

                        if (exporter.indicator != null)
                        {
                            exporter.indicator.OverallProgressValue(100);
                            exporter.indicator.Action("Content DataBases Added");
                            exporter.indicator.Action("Export Completed");
                        }
                    }
                    else
                    {
                        // Unlike the container branch, this filter matches uniqueId on the content
                        // database itself, not on its web application.
                        var contentDbs =
                            exporter.dbContext.ContentDatabases.AsNoTracking().Where(s => s.WebApplication.JobId == exporter.jobId && s.uniqueId == exporter.uniqueId)
                            .AsEnumerable().Select(contentdb => new ContentDBViewModel(contentdb));
                        // ToList materialises the rows once before they are turned into a
                        // DataTable.
                        DataTable view = exporter.GenerateTransposedTable(contentDbs.ToList());
                        DataTableReader reader = view.CreateDataReader();
                        // CreateSummaryPage reads the table through the DataTableReader. The
                        // "Content DataBases" title takes the place of the "Summary" sheet used
                        // above.
                        await exporter.CreateSummaryPage("Content DataBases", reader, null, summarydictionary, cts,
                            (exporter.indicator != null) ? (statusText) => { exporter.indicator.Message(statusText); } : (Action<String>)null);
                        if (exporter.indicator != null)
                        {
                            exporter.indicator.Action("Content DataBases Added");
                            // This branch stops progress at 10 and reports no "Export Completed"
                            // action.
                            exporter.indicator.OverallProgressValue(10);
                        }
                    }                  
                    
                }
            }
        }

        private partial class WebApplicationFeatureExportTask
        {
            /// <summary>
            /// Owning exporter that supplies the context, job filters, helpers and indicator.
            /// </summary>
            private XlsxExporter exporter;

            public WebApplicationFeatureExportTask(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }

            async public Task WebApplicationFeatureExport(Dictionary<string, int?> statisticsdictionary,
                                                          Dictionary<string, string> summarydictionary, CancellationToken cts)
            {
                if (!cts.IsCancellationRequested)
                {
                    if (exporter.IsContainer)
                    {
                        var WebAppFeatures =
                            exporter.dbContext.WebApplicationFeatures.AsNoTracking().Where(s => s.WebApplication.JobId == exporter.jobId && s.WebApplication.uniqueId == exporter.uniqueId)
                            .AsEnumerable().Select(webAppfeature => new FeatureViewModel(webAppfeature));
                        // Here the statistics go into the caller's dictionary. Calling this twice
                        // with the same dictionary throws on the duplicate "Statistics" key.
                        statisticsdictionary.Add("Statistics", 0);
                        // A missing WebApplicationFeature entry in sptreeNodedictionary yields a
                        // null key, which makes Add throw.
                        statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.WebApplicationFeature).FirstOrDefault().Value, WebAppFeatures.Count());

                        exporter.CreateExcelDocument<FeatureViewModel>("Summary", null, statisticsdictionary, summarydictionary,
                            (exporter.indicator != null) ? (statusText) => { exporter.indicator.Message(statusText); } : (Action<String>)null, cts);

                        if (exporter.indicator != null)
                        {
                            exporter.indicator.Action("Summary Page Added");

                            exporter.indicator.OverallProgressValue(10);
                        }

                        // Feature rows are written under the "Farm Features" sheet title.
                        // WebAppFeatures is still a deferred query at this point.
                        exporter.UpdateExcelDifferentSheet("Farm Features", WebAppFeatures, 2, cts,
                            (exporter.indicator != null) ? (statusText) => { exporter.indicator.Message(statusText); } : (Action<String>)null);

                        if (exporter.indicator != null)
                        {
                            exporter.indicator.OverallProgressValue(100);
                            exporter.indicator.Action("Farm Features Added");
                            exporter.indicator.Action("Export Completed");
                        }
                    }
                    else
                    {
                        // Both branches of this method filter by the parent web application's
                        // JobId and uniqueId.
                        var WebAppFeatures =
                            exporter.dbContext.WebApplicationFeatures.AsNoTracking().Where(s => s.WebApplication.JobId == exporter.jobId && s.WebApplication.uniqueId == exporter.uniqueId)
                            .AsEnumerable().Select(webAppfeature => new FeatureViewModel(webAppfeature));
                        DataTable view = exporter.GenerateTransposedTable(WebAppFeatures.ToList());
                        DataTableReader reader = view.CreateDataReader();
                        // Cancellation passes through the token, and status text goes to the
                        // optional callback.
                        await exporter.CreateSummaryPage("Farm Features", reader, null, summarydictionary, cts,
                            (exporter.indicator != null) ? (statusText) => { exporter.indicator.Message(statusText); } : (Action<String>)null);
                        if (exporter.indicator != null)
                        {
                            exporter.indicator.Action("Farm Features Added");
                            exporter.indicator.OverallProgressValue(10);
                        }

                    }
                }
            }
        }
    }
}
