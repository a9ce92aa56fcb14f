/*
 * Runs three site-collection comparison exports into the xlsx workbook, and each one follows the
 * same sequence. It opens a SharePoint context from the shared connection string and stops
 * silently if cancellation was already requested. It then reports start and 20% progress to the
 * optional indicator and awaits a worksheet-building helper. Finally it clears the shared
 * hyperlinkReferences collection and reports progress. Any exception, including one raised by the
 * helper, is caught and written to the error log rather than propagated, so callers see a
 * completed task either way.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Pelvera.SharePoint.Remoting;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

// ReSharper disable once CheckNamespace
namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// Provides methods to export the given enterprise data to xlsx format 
    /// </summary>
    public partial class XlsxExporter : IDisposable
    {
        #region Compare Export

        #region Site Collection

        /// <summary>
        /// Compares all the site permissions exist in a site collection 
        /// </summary>
        /// <param name="cts"></param>
        public async Task CompareSitePermissionsExport(CancellationToken cts)
        {

            // Errors are logged here instead of rethrown, so a failed export ends quietly with the
            // progress left at 20%.
            try
            {


                using (var context = new SharePointContext(connectionString))
                {
                    // Cancellation is checked only once, before work begins; after that, stopping
                    // depends on the helper observing the token.
                    if (!cts.IsCancellationRequested)
                    {
                        indicator?.Action("Export Started");
                        indicator?.OverallProgressValue(20);
                        await ExportSitePermissions(cts, 2);
                        // Empties the shared hyperlink collection so the next export starts with
                        // no entries left over from this sheet.
                        hyperlinkReferences.Clear();
                        indicator?.Action("Site Permissions Added");
                        // Progress stops at 70 here, while the full site export below reports 100.
                        indicator?.OverallProgressValue(70);
                    }


                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
            }
        }

        /// <summary>
        /// Compares all the site permissions levels exist in a site collection 
        /// </summary>
        /// <param name="cts"></param>
        public async Task CompareSitePermissionLevelsExport(CancellationToken cts)
        {


            try
            {

                using (var context = new SharePointContext(connectionString))
                {
                    // Same single up-front cancellation check as above; a token cancelled later is
                    // left to ExportSitePermissionLevels.
                    if (!cts.IsCancellationRequested)
                    {

                        indicator?.Action("Export Started");
                        indicator?.OverallProgressValue(20);
                        await ExportSitePermissionLevels(cts, 2);
                        hyperlinkReferences.Clear();
                        indicator?.Action("Site Permissions Levels Added");
                        indicator?.OverallProgressValue(70);

                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
            }
        }

        /// <summary>
        /// Compares all the site related information exist in a site collection 
        /// </summary>
        /// <param name="cts"></param>
        public async Task CompareSiteExport(CancellationToken cts)
        {
            try
            {

                using (var context = new SharePointContext(connectionString))
                {
                    if (!cts.IsCancellationRequested)
                    {
                        // Counts the lists of the first web in the site and passes that number to
                        // ExportSite; First() throws on a site with no webs, which the catch below
                        // logs.
                        var totalLists = context.Site.Webs.First().Lists.Count();
                        indicator?.Action("Export Started");
                        indicator?.OverallProgressValue(20);
                        await ExportSite(cts, totalLists);
                        hyperlinkReferences.Clear();
                        indicator?.Action("Export Completed");
                        // Only this export reports 100 on success.
                        indicator?.OverallProgressValue(100);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "SiteExport()", ex);
            }

        }

        #endregion

        #endregion
    }
}
