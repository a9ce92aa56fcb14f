/*
 * Exports the current job's feature definitions to an Excel workbook through nested helper classes
 * that share the outer XlsxExporter's database context, job id, dictionaries and optional progress
 * indicator. ServerExporter, as shown here, only keeps that exporter reference.
 * FeatureDefinitionExporter takes one of two paths. In container mode it loads every feature
 * definition of the job, adds their count to the exporter's statistics dictionary, writes a
 * summary sheet and then a feature definitions sheet. Otherwise it also filters by the exporter's
 * uniqueId, transposes the rows into a table and writes that table as the summary page.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Threading;
using System.Data;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Validation;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Drawing;
using System.Linq.Expressions;
using System.Threading.Tasks;
using System.Web;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Excel = DocumentFormat.OpenXml.Spreadsheet;
using System.ServiceModel;

namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// Export class for exporting to  .xlsx (excel) file format.
    /// </summary>
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Exports the servers of the current job.
        /// </summary>
        private partial class ServerExporter
        {
            /// <summary>
            /// Outer exporter whose state this helper reads and writes.
            /// </summary>
            private XlsxExporter exporter;

            public ServerExporter(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }
        }

        /// <summary>
        /// Exports the feature definitions of the current job.
        /// </summary>
        private class FeatureDefinitionExporter
        {
            private XlsxExporter exporter;

            public FeatureDefinitionExporter(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }

            /// <summary>
            /// The token is checked once on entry and is also passed to each sheet writer.
            /// </summary>
            public async Task FeatureDefintionExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
            {
                // Returns before any query runs, so nothing is written.
                if (cts.IsCancellationRequested)
                {
                    return;
                }

                if (exporter.IsContainer)
                {
                    // The query is deferred, and view models are built in memory after
                    // AsEnumerable. Count() below runs the query, and enumerating the sequence
                    // again runs it again.
                    IEnumerable<FeatureDefinitionViewModel> featureDefinitions = exporter.dbContext.FeatureDefinitions.AsNoTracking()
                        .Where(m => m.Farm.JobId == exporter.jobId)
                        .AsEnumerable()
                        .Select(featuredefintion => new FeatureDefinitionViewModel(featuredefintion));

                    // Dictionary.Add throws if "Statistics" is already present, so a second call
                    // on the same exporter fails here.
                    exporter.statisticsdictionary.Add("Statistics", 0);
                    Dictionary<string, int?> exporterStatistics = exporter.statisticsdictionary;
                    // If no FeatureDefinition entry exists, FirstOrDefault gives a default pair
                    // whose Value is null, and the Add below then throws.
                    KeyValuePair<SPTreeNodeType, string> featureNode = exporter.sptreeNodedictionary
                        .Where(m => m.Key == SPTreeNodeType.FeatureDefinition)
                        .FirstOrDefault();
                    exporterStatistics.Add(featureNode.Value, featureDefinitions.Count());

                    // This passes the statisticsdictionary parameter, not the exporter field
                    // updated above.
                    exporter.CreateExcelDocument<FeatureDefinitionViewModel>("Summary", null, statisticsdictionary, summarydictionary,
                        exporter.indicator != null ? new Action<string>(statusText => exporter.indicator.Message(statusText)) : null,
                        cts, null);
                    // The message callback checks for a null indicator, and so do these progress
                    // calls.
                    if (exporter.indicator != null)
                    {
                        exporter.indicator.Action("Summary Page Added");
                        exporter.indicator.OverallProgressValue(100);
                    }

                    // The feature definitions sheet is added after the summary sheet has been
                    // created.
                    exporter.UpdateExcelDifferentSheet<FeatureDefinitionViewModel>("Feature Definitions", featureDefinitions, 2, cts,
                        exporter.indicator != null ? new Action<string>(statusText => exporter.indicator.Message(statusText)) : null,
                        null);
                    if (exporter.indicator != null)
                    {
                        exporter.indicator.Action("FeatureDefinitions Added");
                        exporter.indicator.OverallProgressValue(100);
                    }
                    // Stops the container export from falling through into the single-item path
                    // below.
                    return;
                }

                // Outside container mode, only rows that also match the exporter's uniqueId are
                // exported.
                IEnumerable<FeatureDefinitionViewModel> featureDefinitionList = exporter.dbContext.FeatureDefinitions.AsNoTracking()
                    .Where(m => m.Farm.JobId == exporter.jobId && m.uniqueId == exporter.uniqueId)
                    .AsEnumerable()
                    .Select(featuredefintion => new FeatureDefinitionViewModel(featuredefintion));

                // ToList runs the query once, and the transposed table is built from that list.
                DataTable transposedTable = exporter.GenerateTransposedTable<FeatureDefinitionViewModel>(featureDefinitionList.ToList(), null);
                DataTableReader tableReader = transposedTable.CreateDataReader();

                // Only the summary page is written here, with no separate feature definitions
                // sheet.
                await exporter.CreateSummaryPage("Summary", tableReader, null, summarydictionary, cts,
                    exporter.indicator != null ? new Action<string>(statusText => exporter.indicator.Message(statusText)) : null);

                // The progress report runs only when an indicator was supplied.
                if (exporter.indicator != null)
                {
                    exporter.indicator.Action("FeatureDefinitions Added");
                    exporter.indicator.OverallProgressValue(100);
                }
            }
        }
    }
}
