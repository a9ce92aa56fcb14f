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
                // A token cancelled before the call makes the method return without querying or
                // writing anything.
                if (!cts.IsCancellationRequested)
                {
                    if (ayo.IsContainer)
                    {
                        // The query stays deferred, so Count() below and the detail sheet each run
                        // it against the database again.
                        var linqQuery = ayo.ot.WebApplicationFeatures.AsNoTracking()
                        .Where(s => s.WebApplication.JobId == ayo.jobId && s.WebApplication.uniqueId == ayo.uniqueId)
                        .AsEnumerable()
                        .Select(siteFeature => new FeatureViewModel(siteFeature));

                        // Add throws if these keys are already present, so this branch assumes a
                        // fresh statistics dictionary for each export.
                        ayo.statisticsdictionary.Add("Statistics", 0);
                        ayo.statisticsdictionary.Add(ayo.sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.SiteCollection).FirstOrDefault().Value, linqQuery.Count());
                        // Progress callbacks are passed only when an indicator exists, and the
                        // lines after this likewise skip the indicator when it is absent.
                        ayo.CreateExcelDocument<FeatureViewModel>("Summary", null, statisticsdictionary, summarydictionary, ayo.indicator != null ? ayu : (Action<String>)null, cts);
                        ayo.indicator?.Action("Summary Page Added");
                        ayo.indicator?.OverallProgressValue(10);

                        // Detail rows go to a separate sheet; progress jumps from 10 straight to
                        // 100 once it finishes.
                        ayo.UpdateExcelDifferentSheet("Web Application Features", linqQuery, 2, cts, ayo.indicator != null ? ayv : (Action<String>)null);
                        ayo.indicator?.OverallProgressValue(100);
                        ayo.indicator?.Action("Web Application Features Added");
                        ayo.indicator?.Action("Export Completed");
                    }
                    else
                    {
                        var linqQuery = ayo.ot.WebApplicationFeatures.AsNoTracking()
                        .Where(s => s.WebApplication.JobId == ayo.jobId && s.uniqueId == ayo.uniqueId)
                        .AsEnumerable()
                        .Select(siteFeature => new FeatureViewModel(siteFeature));
                        // ToList materialises every feature so the table can be transposed in
                        // memory.
                        DataTable webApplicationFeaturesTable = ayo.GenerateTransposedTable<FeatureViewModel>(linqQuery.ToList(), null);
                        DataTableReader dataTableReader = webApplicationFeaturesTable.CreateDataReader();
                        await ayo.CreateSummaryPage("Web Application Features", dataTableReader, null, summarydictionary, cts, ayo.indicator != null ? ayx : (Action<String>)null);
                        ayo.indicator?.Action("Web Application Features Added");
                        ayo.indicator?.OverallProgressValue(100);
                    }
                }
            }
        }
    }
}
