/*
 * Exports a job's site features or site columns to an Excel workbook, with IsContainer choosing
 * between two paths. The container path writes a Summary sheet from the statistics and summary
 * dictionaries, then adds every matching item to a separate sheet. The other path narrows the
 * query to the one item whose uniqueId matches, transposes it into a DataTable and writes it as a
 * summary page. The compare methods hand off to ExportSiteFeature or ExportSiteColumns and then
 * clear hyperlinkReferences. All paths read shared instance state (dbContext, jobId,
 * parentUniqueId, uniqueId, indicator) and report progress only when indicator is set.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Data;
using System.Threading;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SharePoint.Remoting;
using Pelvera.Windows.Management;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.Data.SqlClient;
namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// Class to handle Excel export activity
    /// </summary>
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// While exporting the site features and site columns part of a sitecollection
        /// </summary>
        public async Task SiteFeaturesExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            // Cancellation is checked only here, so a token cancelled after this point does not
            // stop this method's own steps.
            if (cts.IsCancellationRequested)
                return;

            if (IsContainer)
            {

                // The query is deferred and read without change tracking, and it matches every
                // feature of the parent web in this job.
                var sitecolumns = from s in dbContext.SiteFeatures.AsNoTracking() where s.Web.JobId == jobId && s.Web.uniqueId == parentUniqueId select s;
                // Select is lazy, so Count() below and the sheet writer each enumerate it and each
                // runs the database query.
                var siteFeatureviewlist = sitecolumns.AsEnumerable().Select(sitefeature => new FeatureViewModel(sitefeature));
                // Dictionary.Add throws if the caller's dictionary already holds this key, so a
                // fresh dictionary is needed per export.
                statisticsdictionary.Add("Statistics", 0);
                // If sptreeNodedictionary has no SiteFeature entry, FirstOrDefault yields a
                // default pair whose null Value becomes the key, and Add throws
                // ArgumentNullException.
                statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.SiteFeature).FirstOrDefault().Value, siteFeatureviewlist.Count());

                // The Summary sheet is written first and the features sheet after it, and with
                // indicator null no status callback is passed.
                CreateExcelDocument<FeatureViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts, null);
                indicator?.Action("Summary Page Added");
                indicator?.OverallProgressValue(10);

                UpdateExcelDifferentSheet<FeatureViewModel>("Site Features", siteFeatureviewlist, 2, cts, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : null, null);
                indicator?.OverallProgressValue(100);
                indicator?.Action("Site Features Added");
                indicator?.Action("Export Completed");

            }
            else
            {
                // Adding the uniqueId match narrows the result to the single selected feature, so
                // the table usually has zero or one row.
                var sitecolumns = from s in dbContext.SiteFeatures.AsNoTracking() where s.Web.JobId == jobId && s.Web.uniqueId == parentUniqueId && s.uniqueId == uniqueId select s;

                var siteFeatureviewlist = sitecolumns.AsEnumerable().Select(sitefeature => new FeatureViewModel(sitefeature));

                // ToList runs the query once, and the transposed table is built from that
                // materialized list.
                DataTable sitefeaturestable = GenerateTransposedTable(siteFeatureviewlist.ToList());

                DataTableReader siteFeaturesReader = sitefeaturestable.CreateDataReader();
                // Unlike the container path, this summary page is written asynchronously and
                // awaited before progress is reported.
                await CreateSummaryPage("Site Features", siteFeaturesReader, null, summarydictionary, cts, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : null);

                indicator?.Action("Site Features Added");
                indicator?.OverallProgressValue(10);

            }

        }

        public async Task CompareSiteFeaturesExport(CancellationToken cts)
        {
            // Every exception inside is logged and swallowed, so the caller sees a normal
            // completion even when the export fails.
            try
            {
                using (SharePointContext ot = new SharePointContext(connectionString))
                {
                    if (cts.IsCancellationRequested)
                        return;

                    // The feature compare passes 2 here, while the column compare passes 2000.
                    int recordCount = 2;
                    if (indicator != null)
                    {
                        indicator.Action("Export Started");
                        indicator.OverallProgressValue(20);
                    }

                    await ExportSiteFeature(cts, recordCount);
                    // hyperlinkReferences is cleared after the export so that its entries do not
                    // carry over into a later export on this instance.
                    hyperlinkReferences.Clear();
                    if (indicator != null)
                    {
                        indicator.Action("Site Features Added");
                        indicator.OverallProgressValue(70);
                    }
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
            }

        }

        /// <summary>
        /// While exporting the site columns part of a sitecollection
        /// </summary>
        public async Task SiteColumnsExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            
                if (cts.IsCancellationRequested)
                    return;

                if (IsContainer)
                {

                    var sitecolumns = from s in dbContext.SiteColumns.AsNoTracking() where s.Web.JobId == jobId && s.Web.uniqueId == parentUniqueId select s;
                    var siteColumnviewlist = sitecolumns.AsEnumerable().Select(sitecolumn => new FieldViewModel(sitecolumn));
                    // The columns Statistics entry is null, while the features export stores 0.
                    statisticsdictionary.Add("Statistics", null);
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.SiteColumn).FirstOrDefault().Value, siteColumnviewlist.Count());


                    CreateExcelDocument<FieldViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts, null);
                    indicator?.Action("Summary Page Added");
                    indicator?.OverallProgressValue(10);

                    UpdateExcelDifferentSheet<FieldViewModel>("Site Columns", siteColumnviewlist, 2, cts, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : null, null);
                    indicator?.OverallProgressValue(100);
                    indicator?.Action("Site Columns Added");
                indicator?.Action("Export Completed");

            }
                else
                {

                    // As with features, the uniqueId match narrows the result to the single
                    // selected column.
                    var sitecolumns = from s in dbContext.SiteColumns.AsNoTracking() where s.Web.JobId == jobId && s.Web.uniqueId == parentUniqueId && s.uniqueId == uniqueId select s;

                    var siteColumnviewlist = sitecolumns.AsEnumerable().Select(sitecolumn => new FieldViewModel(sitecolumn));

                    DataTable sitecolumnstable = GenerateTransposedTable(siteColumnviewlist.ToList());

                    // The using block disposes the reader once the awaited summary page has been
                    // written.
                    using (DataTableReader siteColumnsReader = sitecolumnstable.CreateDataReader())
                    {

                        await CreateSummaryPage("Site Columns", siteColumnsReader, null, summarydictionary, cts, indicator != null ? new Action<string>(statusText => indicator.Message(statusText)) : null);
                    }

                indicator?.Action("Site Columns Added");
                indicator?.OverallProgressValue(10);

            }
            
        }

        /// <summary>
        /// With no try/catch here, exceptions from ExportSiteColumns reach the caller, unlike
        /// CompareSiteFeaturesExport.
        /// </summary>
        public async Task CompareSiteColumnsExport(CancellationToken cts)
        {
            if (cts.IsCancellationRequested)
                return;


            int recordCount;


            if (indicator != null)
            {
                indicator.Action("Export Started");
                indicator.OverallProgressValue(20);
            }


            recordCount = 2000;



            await ExportSiteColumns(cts, recordCount);
            // Clearing after the awaited export keeps column links out of any later export on this
            // instance.
            hyperlinkReferences.Clear();

            if (indicator != null)
            {
                indicator.Action("Site Columns Added");
                indicator.OverallProgressValue(70);
            }
        }

    }
}
