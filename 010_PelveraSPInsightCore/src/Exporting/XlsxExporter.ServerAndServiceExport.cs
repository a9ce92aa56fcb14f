/*
 * Builds the server or service export workbook from the job's farm data in dbContext and reports
 * progress through the optional indicator. Both methods follow the same path. When IsContainer is
 * set, every row for the job is loaded, a "Summary" document is created, and the rows are written
 * to a second sheet at index 2. Otherwise the query also matches uniqueId, and the rows are
 * transposed into a DataTable that is passed to CreateSummaryPage. Both methods first record a
 * "Statistics" entry and a row count in the instance statisticsdictionary.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Data.Entity;
using Pelvera.SPInsight.Core.Models.ViewModels;
namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// Provides methods to generate excel files.
    /// </summary>
    public partial class XlsxExporter : IDisposable
    {
        #region Server Export

        private async Task ServerExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            // Cancellation is checked only here, before any query runs; after this, the token is
            // only passed on to the sheet-building calls.
            if (cts.IsCancellationRequested)
                return;
            if (IsContainer)
            {
                // AsEnumerable moves the ServerViewModel construction into memory after the
                // filtered query. Because the sequence is deferred, Count() and
                // UpdateExcelDifferentSheet each enumerate it, so the query runs once for each.
                IEnumerable<ServerViewModel> listofservers = dbContext.Servers
                    .AsNoTracking()
                    .Where(m => m.Farm.JobId == this.jobId).AsEnumerable().Select(server => new ServerViewModel(server));
                // Dictionary.Add throws on a duplicate key, so a second export on the same
                // instance throws at this line if the field was not cleared. The counts go into
                // the field, while the statisticsdictionary parameter is what gets passed on
                // below.
                this.statisticsdictionary.Add("Statistics", 0);
                this.statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.Server).FirstOrDefault().Value, listofservers.Count());
                // Each call gets a callback that forwards status text to indicator.Message, or
                // null when there is no indicator.
                CreateExcelDocument<ServerViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? (Action<string>)((statusText) =>
                {
                    indicator.Message(statusText);
                }) : null, cts);
                if (indicator != null)
                {
                    indicator.Action("Summary Page Added");
                    indicator.OverallProgressValue(100);
                }
                // Writes the rows to a sheet named "Servers" at position 2, after the summary
                // created just above.
                UpdateExcelDifferentSheet<ServerViewModel>("Servers", listofservers, 2, cts, indicator != null ? (Action<string>)((statusText) =>
                {
                    indicator.Message(statusText);
                }) : null);
                if (indicator != null)
                {
                    indicator.Action("Servers Added");
                    indicator.OverallProgressValue(100);
                }
                // Returning here keeps the container export from also running the single-item
                // summary path below.
                return;
            }

            IEnumerable<ServerViewModel> listofserver = dbContext.Servers
                .AsNoTracking()
                .Where(m => m.Farm.JobId == this.jobId && m.uniqueId == this.uniqueId)
                .AsEnumerable()
                .Select(server => new ServerViewModel(server));
            this.statisticsdictionary.Add("Statistics", 0);
            this.statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.Server).FirstOrDefault().Value, listofserver.Count());
            // ToList runs the query once, and the transposed table is built from that materialized
            // list.
            DataTable serverData = this.GenerateTransposedTable<ServerViewModel>(listofserver.ToList());
            // The table is read through a data reader built from the transposed table.
            await CreateSummaryPage("Servers", serverData.CreateDataReader(), statisticsdictionary, summarydictionary, cts, indicator != null ? (Action<string>)((statusText) =>
            {
                indicator.Message(statusText);
            }) : null);
            if (indicator != null)
            {
                indicator.Action("Servers Added");
                indicator.OverallProgressValue(100);
            }
        }
        #endregion

        #region Service Export
        public async Task ServiceExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            if (cts.IsCancellationRequested)
                return;

            // Same container flow as ServerExport, using Services and a sheet named "Services".
            if (IsContainer)
            {
                var listofserver = dbContext.Services.AsNoTracking().Where(m => m.Farm.JobId == this.jobId).AsEnumerable().Select(server => new ServiceViewModel(server));
                this.statisticsdictionary.Add("Statistics", 0);
                this.statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.Service).FirstOrDefault().Value, listofserver.Count());
                CreateExcelDocument<ServiceViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? (Action<string>)((statusText) =>
                {
                    indicator.Message(statusText);
                }) : null, cts);
                if (indicator != null)
                {
                    indicator.Action("Summary Page Added");
                    indicator.OverallProgressValue(100);
                }
                UpdateExcelDifferentSheet<ServiceViewModel>("Services", listofserver, 2, cts, indicator != null ? (Action<string>)((statusText) =>
                {
                    indicator.Message(statusText);
                }) : null);
                if (indicator != null)
                {
                    indicator.Action("Services Added");
                    indicator.OverallProgressValue(100);
                }
            }
            else
            {
                // Same single-item flow as ServerExport: the rows are filtered by jobId and
                // uniqueId, then transposed for CreateSummaryPage.
                var listofservices = dbContext.Services.AsNoTracking()
                    .Where(m => m.Farm.JobId == this.jobId && m.uniqueId == this.uniqueId)
                    .AsEnumerable()
                    .Select(service => new ServiceViewModel(service));
                this.statisticsdictionary.Add("Statistics", 0);
                this.statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.Service).FirstOrDefault().Value, listofservices.Count());
                DataTable serviceData = this.GenerateTransposedTable<ServiceViewModel>(listofservices.ToList());
                await CreateSummaryPage("Services", serviceData.CreateDataReader(), statisticsdictionary, summarydictionary, cts, indicator != null ? (Action<string>)((statusText) =>
                {
                    indicator.Message(statusText);
                }) : null);
                if (indicator != null)
                {
                    indicator.Action("Services Added");
                    indicator.OverallProgressValue(100);
                }
            }
        }
        #endregion
    }
}
