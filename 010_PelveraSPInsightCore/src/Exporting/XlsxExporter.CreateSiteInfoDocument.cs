/*
 * Exports a job's web application features to Excel, reading them without change tracking and
 * wrapping each in a FeatureViewModel. Container exporters write a summary page and then a
 * separate features sheet, reporting progress at 10 and then 100. Other exporters transpose the
 * features into a DataTable and give a reader over it to the asynchronous summary-page builder.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        private partial class al
        {
            public async Task WebApplicationExport(Dictionary<String, Int32?> statisticsdictionary, Dictionary<String, String> summarydictionary, CancellationToken cts)
            {
                // Cancellation is checked only here; after this point the token is just passed on
                // to the writers.
                if (!cts.IsCancellationRequested)
                {
                    if (exporter.IsContainer)
                    {
                        // Features are matched on their parent web application's job and unique
                        // id. The query is deferred, so Count below and the sheet writer each run
                        // it separately.
                        var linqQuery = exporter.dbContext.WebApplicationFeatures.AsNoTracking()
                        .Where(s => s.WebApplication.JobId == exporter.jobId && s.WebApplication.uniqueId == exporter.uniqueId)
                        .AsEnumerable()
                        .Select(siteFeature => new FeatureViewModel(siteFeature));

                        exporter.statisticsdictionary.Add("Statistics", 0);
                        // Records the feature count under the label that sptreeNodedictionary
                        // holds for SiteCollection nodes.
                        exporter.statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.SiteCollection).FirstOrDefault().Value, linqQuery.Count());
                        // Progress callbacks are passed only when an indicator exists, and the
                        // lines after this likewise skip the indicator when it is absent.
                        exporter.CreateExcelDocument<FeatureViewModel>("Summary", null, statisticsdictionary, summarydictionary, exporter.indicator != null ? ayu : (Action<String>)null, cts);
                        exporter.indicator?.Action("Summary Page Added");
                        exporter.indicator?.OverallProgressValue(10);

                        exporter.UpdateExcelDifferentSheet("Web Application Features", linqQuery, 2, cts, exporter.indicator != null ? ayv : (Action<String>)null);
                        exporter.indicator?.OverallProgressValue(100);
                        exporter.indicator?.Action("Web Application Features Added");
                        exporter.indicator?.Action("Export Completed");
                    }
                    else
                    {
                        // Unlike the container branch, the unique id is compared on the feature
                        // row itself rather than on its web application.
                        var linqQuery = exporter.dbContext.WebApplicationFeatures.AsNoTracking()
                        .Where(s => s.WebApplication.JobId == exporter.jobId && s.uniqueId == exporter.uniqueId)
                        .AsEnumerable()
                        .Select(siteFeature => new FeatureViewModel(siteFeature));
                        // ToList runs the query once, and CreateSummaryPage reads the transposed
                        // table through the reader made below.
                        DataTable webApplicationFeaturesTable = exporter.GenerateTransposedTable<FeatureViewModel>(linqQuery.ToList(), null);
                        DataTableReader dataTableReader = webApplicationFeaturesTable.CreateDataReader();
                        await exporter.CreateSummaryPage("Web Application Features", dataTableReader, null, summarydictionary, cts, exporter.indicator != null ? ayx : (Action<String>)null);
                        exporter.indicator?.Action("Web Application Features Added");
                        // This path writes one page, so progress jumps straight to 100 with no 10
                        // step.
                        exporter.indicator?.OverallProgressValue(100);
                    }
                }
            }
        }
    }
}
