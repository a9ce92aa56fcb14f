/*
 * Exports site content types and web parts from the job's stored data to an Excel workbook, in one
 * of two layouts chosen by IsContainer. For a container node, each method adds two entries to the
 * statistics dictionary, writes a Summary sheet through CreateExcelDocument, then writes the
 * matching rows to a second sheet through UpdateExcelDifferentSheet, reporting progress at 10 and
 * then 100. Otherwise it selects the single item, turns it into a transposed table and writes that
 * as a summary page. Both methods read shared partial-class state: dbContext, jobId,
 * parentUniqueId, uniqueId, sptreeNodedictionary and the optional indicator.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity.Core.Objects;
using System.Linq;
using System.Linq.Expressions;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        #region Inventory Export

        #region SiteContentType

        public async Task SiteContentTypesExport(
            Dictionary<string, int?> statisticsdictionary,
            Dictionary<string, string> summarydictionary,
            CancellationToken cts)
        {
            // Cancellation is checked only here; later steps receive the token and handle it
            // themselves.
            if (cts.IsCancellationRequested)
                return;

            if (IsContainer)
            {
                var sitecontenttypesquery = dbContext.SiteContentTypes.AsNoTracking();
                // The filter runs in memory after AsEnumerable, not in the database query. It
                // keeps rows under the parent web OR whose id equals uniqueId. The sequence is
                // lazy, so Count below and the sheet write each enumerate it again.
                var datatype = sitecontenttypesquery.AsEnumerable().Where(s => s.web.JobId == jobId && (s.web.uniqueId == parentUniqueId || s.id == uniqueId)).Select(sitecontenttype => new ContentTypeViewModel(sitecontenttype));

                // Dictionary.Add throws on a duplicate key, so the caller must pass a dictionary
                // that does not already hold "Statistics".
                statisticsdictionary.Add("Statistics", 0);
                // The row label is the text mapped to SiteContentType in sptreeNodedictionary, and
                // its value is the number of matching content types.
                statisticsdictionary.Add((sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.SiteContentType).FirstOrDefault()).Value, datatype.Count());

                // The data argument is null, so this call builds the summary sheet from the two
                // dictionaries alone; the progress callback is null when there is no indicator.
                CreateExcelDocument<ContentTypeViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : default(Action<string>), cts);

                if (indicator != null)
                {
                    indicator.Action("Summary Page Added");
                    indicator.OverallProgressValue(10);
                }

                UpdateExcelDifferentSheet("Content Types", datatype, 2, cts, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : default(Action<string>));

                if (indicator != null)
                {
                    indicator.OverallProgressValue(100);
                    indicator.Action("Content Types Added");
                    indicator.Action("Export Completed");
                }
                return;
            }


            var contyptypesquery = dbContext.SiteContentTypes.AsNoTracking();
            // All three conditions must hold here, so only the item with id equal to uniqueId
            // under the parent web is selected.
            var datatyp = contyptypesquery.AsEnumerable().Where(s => s.web.JobId == jobId && s.web.uniqueId == parentUniqueId && s.id == uniqueId).Select(sitecontenttype => new ContentTypeViewModel(sitecontenttype));

            // ToList materializes the rows once, and the resulting table is read back through a
            // data reader for the summary page.
            var summaryTable = GenerateTransposedTable(datatyp.ToList());
            var sumamrydatareader = summaryTable.CreateDataReader();

            // Unlike the container branch, this path never reports "Export Completed".
            await CreateSummaryPage("Content Types", sumamrydatareader, null, summarydictionary, cts, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : default(Action<string>));

            if (indicator != null)
            {
                indicator.Action("Content Types Added");
                indicator.OverallProgressValue(100);
            }
        }
        #endregion
        #region WebParts

        #region all webparts in site

        public async Task WebPartsExport(Dictionary<string, int?> statisticsdictionary,
            Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            if (cts.IsCancellationRequested)
                return;

            if (IsContainer)
            {
                // Here Where comes before AsEnumerable, so the filter becomes part of the database
                // query; only the view-model projection runs in memory.
                var webpartsQuery = dbContext.WebParts.AsNoTracking()
                    .Where(s => s.web.JobId == jobId && s.web.uniqueId == parentUniqueId).AsEnumerable()
                    .Select(s => new WebPartsViewModel(s));

                statisticsdictionary.Add("Statistics", 0);
                // Counting enumerates the query, and the sheet write below enumerates it again, so
                // the rows are fetched twice.
                statisticsdictionary.Add((sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.WebPart).FirstOrDefault()).Value, webpartsQuery.Count());

                CreateExcelDocument<WebPartsViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : default(Action<string>), cts);

                if (indicator != null)
                {
                    indicator.Action("Summary Page Added");
                    indicator.OverallProgressValue(10);
                }

                UpdateExcelDifferentSheet("Web Parts", webpartsQuery, 2, cts, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : default(Action<string>));

                if (indicator != null)
                {
                    indicator.OverallProgressValue(100);
                    indicator.Action("Web Parts Added");
                    indicator.Action("Export Completed");
                }
                return;
            }

            // Web parts are matched on s.uniqueId, while content types are matched on s.id.
            var webpartsquery = dbContext.WebParts.AsNoTracking()
                    .Where(s => s.web.JobId == jobId && s.web.uniqueId == parentUniqueId && s.uniqueId == uniqueId).AsEnumerable()
                    .Select(s => new WebPartsViewModel(s));

            var summaryTable = GenerateTransposedTable(webpartsquery.ToList());
            var sumamrydatareader = summaryTable.CreateDataReader();

            await CreateSummaryPage("Web Parts", sumamrydatareader, null, summarydictionary, cts, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : default(Action<string>));

            if (indicator != null)
            {
                indicator.Action("Web Parts Added");
                indicator.OverallProgressValue(100);
            }
        }
        #endregion
        #endregion
        #endregion
    }
}
