/*
 * Exports a job's farm solutions to a workbook through the owning XlsxExporter, using its database
 * context, job and unique identifiers, shared statistics dictionary and optional progress
 * indicator. In container mode it loads every solution of the job, writes a summary workbook and
 * then adds a separate "Farm Solutions" sheet. Otherwise it also filters by unique id, transposes
 * the rows into a table and writes them onto the summary page. Both paths record a "Statistics"
 * entry of zero and the solution count.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.Threading.Tasks;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter
    {
        private class FarmSolutionExportTask
        {
            private XlsxExporter exporter;

            public FarmSolutionExportTask(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }

            public async Task FarmSolutionExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
            {
                // Cancellation is checked only here; the later steps get the token themselves.
                if (cts.IsCancellationRequested)
                    return;
                Action<string> reportProgress = null;
                Action<string> excelprogress = null;
                Action<string> UpdateExcelProgress = null;
                if (exporter.IsContainer)
                {
                    var farmsolutionsnodbquery = exporter.dbContext.FarmSolutions.AsNoTracking().Where(f => (f.Farm.JobId == exporter.jobId)).AsEnumerable();
                    // Select is deferred, so Count() and each later enumeration run the database
                    // query again.
                    var farmsolutions = farmsolutionsnodbquery.Select((farmsolution) => new SolutionViewModel(farmsolution));
                    // Dictionary.Add throws if the key already exists, so each path can run only
                    // once against the exporter's statistics dictionary.
                    exporter.statisticsdictionary.Add("Statistics", 0);
                    // If no FarmSolution node is in the dictionary, FirstOrDefault yields a null
                    // Value, and Add throws on a null key.
                    exporter.statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.FarmSolution).FirstOrDefault().Value, farmsolutions.Count());
                    // The lambda is stored and passed at once; with no indicator, null is passed
                    // and no status messages are sent.
                    exporter.CreateExcelDocument<FarmSolution>("Summary", null, statisticsdictionary, summarydictionary, exporter.indicator != null ? reportProgress = statusText => exporter.indicator.Message(statusText) : null, cts);
                    exporter.indicator?.Action("Summary Page Added");
                    exporter.indicator?.OverallProgressValue(100);
                    // The solutions go to sheet position 2, after the summary sheet.
                    exporter.UpdateExcelDifferentSheet("Farm Solutions", farmsolutions, 2, cts, exporter.indicator != null ? excelprogress = statusText => exporter.indicator.Message(statusText) : null);
                    exporter.indicator?.Action("Services Added");
                    exporter.indicator?.OverallProgressValue(100);
                }
                else
                {
                    var farmsolutionsnodbquery = exporter.dbContext.FarmSolutions.AsNoTracking().Where(f => (f.Farm.JobId == exporter.jobId) && (f.uniqueId == exporter.uniqueId)).AsEnumerable();
                    var farmsolutions = farmsolutionsnodbquery.Select((farmsolution) => new SolutionViewModel(farmsolution));
                    exporter.statisticsdictionary.Add("Statistics", 0);
                    exporter.statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.FarmSolution).FirstOrDefault().Value, farmsolutions.Count());
                    // Solutions become columns of the transposed table, which is read through a
                    // data reader.
                    DataTable dtFarm = exporter.GenerateTransposedTable(farmsolutions.ToList());
                    var dtservievce = dtFarm.CreateDataReader();
                    await exporter.CreateSummaryPage("Farm Solutions", dtservievce, statisticsdictionary, summarydictionary, cts, exporter.indicator != null ? UpdateExcelProgress = statusText => exporter.indicator.Message(statusText) : null);
                    exporter.indicator?.Action("Farm Solutions Added");
                    exporter.indicator?.OverallProgressValue(100);
                }
            }
        }
    }
}
