/*
 * Writes SharePoint site template, list template, site user and site permission data into an xlsx
 * workbook, and reports progress through an optional indicator. SiteTemplateExport reads web
 * template rows for the current job from the database context. For a container it builds a Summary
 * sheet and then a separate "Site Templates" sheet; otherwise the templates are transposed into
 * the Summary page itself. The four Compare methods share one shape: return early on cancellation,
 * await an Export method with header row 2, clear hyperlinkReferences, then move progress from 20
 * to 70. Exceptions in those methods are logged, not rethrown.
 */
#region NameSpace Import and Common Settings

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.SharePoint.Client;
using System.Security.Policy;
using System.Runtime.InteropServices.ComTypes;
using System.Data.Entity;
using System.Linq.Expressions;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

#endregion

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        #region Sharepoint 2010 and 2013 Exporting



        /// <summary>
        /// Cancellation is checked only on entry; after that the token is passed on to the
        /// sheet-writing calls.
        /// </summary>
        private async Task SiteTemplateExport(Dictionary<string, int?> statisticsdictionary,
            Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            if (!cts.IsCancellationRequested)
            {
                int currentHeaderRowCount = 2;
                if (IsContainer)
                {
                    // AsNoTracking reads rows without change tracking, and AsEnumerable moves the
                    // view-model construction into memory. The query is deferred, so Count() below
                    // and the sheet write each enumerate it against the database.
                    var siteTemplateUsage = dbContext.WebTemplates.AsNoTracking().Where(s => s.SiteCollection.JobId == this.jobId && s.SiteCollection.uniqueId == this.parentUniqueId).AsEnumerable().Select(sitetemplate => new WebtemplateViewModel(sitetemplate));
                    // Dictionary.Add throws if the key already exists, so this path expects the
                    // dictionary not to hold these keys yet.
                    this.statisticsdictionary.Add("Statistics", 0);

                    // The statistics label comes from the tree node entry for
                    // SiteCollectionWebTemplate, and its value is the number of templates found.
                    this.statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.SiteCollectionWebTemplate).FirstOrDefault().Value, siteTemplateUsage.Count());

                    // The summary sheet has to exist before the detail sheet is added. The
                    // callback is null when no indicator is set, and the calls that follow skip
                    // indicator when it is null.
                    CreateExcelDocument<WebApplicationViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? statusText => indicator.Message(statusText) : (Action<string>)null, cts, null);
                    indicator?.Action("Summary Page Added");
                    // Progress goes to 10 once the summary exists and to 100 after the detail
                    // sheet, with no steps in between.
                    indicator?.OverallProgressValue(10);
                    UpdateExcelDifferentSheet("Site Templates", siteTemplateUsage, currentHeaderRowCount, cts, indicator != null ? statusText => indicator.Message(statusText) : (Action<string>)null, null);
                    indicator?.OverallProgressValue(100);
                    indicator?.Action("Site Templates Added");
                    currentHeaderRowCount++;
                    // Returning here keeps the container case from also writing the transposed
                    // summary below.
                    return;
                }

                // Outside a container, templates are matched on their own uniqueId rather than on
                // the site collection's parent id.
                var siteTemplates = dbContext.WebTemplates.AsNoTracking().Where(s => s.SiteCollection.JobId == this.jobId && s.uniqueId == this.uniqueId).AsEnumerable().Select(sitetemplate => new WebtemplateViewModel(sitetemplate));
                // ToList runs the query once, and the transposed DataTable is read through a
                // DataTableReader. As a result the template data lands on the Summary page instead
                // of in a separate sheet.
                var transposeSiteTemplates = GenerateTransposedTable(siteTemplates.ToList());
                DataTableReader transposeReader = transposeSiteTemplates.CreateDataReader();
                await CreateSummaryPage("Summary", transposeReader, statisticsdictionary, summarydictionary, cts, indicator != null ? statusText => indicator.Message(statusText) : (Action<string>)null);
                indicator?.Action("Site Templates Added");
                indicator?.OverallProgressValue(100);
                currentHeaderRowCount++;
            }
        }

        /// <summary>
        /// Exports the site templates and brackets the work with progress messages.
        /// </summary>
        private async Task CompareSiteTemplatesExport(CancellationToken cts)
        {
            try
            {
                // The context lives only for the export and is disposed on return, on cancellation
                // or when an exception escapes.
                using (SharePointContext scc = new SharePointContext(connectionString))
                {
                    if (cts.IsCancellationRequested)
                    {
                        return;
                    }
                    int currentHeaderRowCount = 2;
                    indicator?.Action("Export Started");
                    indicator?.OverallProgressValue(20);
                    // Awaiting first means hyperlinkReferences is cleared only after the export
                    // has finished using it.
                    await ExportSiteTemplates(cts, currentHeaderRowCount);
                    // Clearing the references stops them carrying over into the next export run on
                    // this instance.
                    hyperlinkReferences.Clear();
                    indicator?.Action("Site Templates Added");
                    indicator?.OverallProgressValue(70);
                }
            }
            catch (Exception ex)
            {
                // The exception is swallowed, so the returned task completes normally and progress
                // 70 is never reported.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
            }
        }

        /// <summary>
        /// Same flow as the site template comparison, but it exports list templates.
        /// </summary>
        private async Task CompareListTemplatesExport(CancellationToken cts)
        {
            try
            {
                using (SharePointContext scc = new SharePointContext(connectionString))
                {
                    if (cts.IsCancellationRequested)
                    {
                        return;
                    }
                    int currentHeaderRowCount = 2;
                    indicator?.Action("Export Started");
                    indicator?.OverallProgressValue(20);
                    await ExportListTemplates(cts, currentHeaderRowCount);
                    // Cleared after the awaited export, for the same reason as in the site
                    // template comparison.
                    hyperlinkReferences.Clear();
                    indicator?.Action("List Templates Added");
                    indicator?.OverallProgressValue(70);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
            }
        }

        /// <summary>
        /// Same flow, but it exports site users; the header row count is set after the first
        /// progress calls, still starting at 2.
        /// </summary>
        private async Task CompareSiteUsersExport(CancellationToken cts)
        {
            try
            {
                using (SharePointContext scc = new SharePointContext(connectionString))
                {
                    if (cts.IsCancellationRequested)
                    {
                        return;
                    }
                    indicator?.Action("Export Started");
                    indicator?.OverallProgressValue(20);
                    int currentHeaderRowCount = 2;
                    await ExportSiteUsers(cts, currentHeaderRowCount);
                    hyperlinkReferences.Clear();
                    indicator?.Action("Site Users Added");
                    indicator?.OverallProgressValue(70);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
            }
        }




        /// <summary>
        /// Same flow, but it exports site permissions through ExportSitePermissions.
        /// </summary>
        private async Task CompareSitePermissionsExport(CancellationToken cts)
        {
            try
            {
                using (SharePointContext scc = new SharePointContext(connectionString))
                {
                    if (cts.IsCancellationRequested)
                    {
                        return;
                    }
                    int currentHeaderRowCount = 2;
                    indicator?.Action("Export Started");
                    indicator?.OverallProgressValue(20);
                    await ExportSitePermissions(cts, currentHeaderRowCount);
                    hyperlinkReferences.Clear();
                    indicator?.Action("Site Templates Added");
                    indicator?.OverallProgressValue(70);
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed here too, so callers cannot tell a failed export
                // from a finished one.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
            }
        }


        #endregion
    }
}
