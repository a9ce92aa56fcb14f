/*
 * Builds a site comparison workbook by running twenty export steps in a fixed order. Each step is
 * given a page number one past the value the previous step returned, so the steps must run in this
 * sequence. The shared hyperlinkReferences collection is cleared between steps. Progress goes to
 * the optional indicator as a message and a percentage that rises by 5 after each step, ending at
 * 100. Any exception stops the remaining steps and is written to the error log instead of reaching
 * the caller.
 */
using System;
using System.Collections.Generic;
using Pelvera.Windows.Application.Logging;
using System.Data.SqlClient;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Threading.Tasks;
using System.Threading;
using System.Data.Entity;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Packaging;
using Excel = DocumentFormat.OpenXml.Office2010.Excel;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// The token is checked once here and is also passed into every step. Page numbers are
        /// chained: if ExportSite, which starts at page 2, returns 4, ExportSiteFeature starts at
        /// 5, and so on through ExportListContentMetadata.
        /// </summary>
        private async Task CompareSiteExport(CancellationToken cts)
        {
            try
            {
                // The context is disposed when this block exits, both on normal completion and
                // when an exception jumps to the catch below.
                using (var spContext = new SharePointContext(connectionString))
                {
                    // A token already cancelled at this point returns before any step runs, so no
                    // page is exported and no progress is reported.
                    if (cts.IsCancellationRequested) return;
                    indicator?.Action("Export Started");
                    // The literal 2 is the page number the whole sequence starts from. The
                    // returned value is the page this step reports back, and the next step builds
                    // on it.
                    var pagecount = await ExportSite(cts, 2);
                    // The collection is shared with the export steps. Clearing it after each step
                    // means references gathered by one step are not carried into the next.
                    hyperlinkReferences.Clear();
                    indicator?.Action("Sites Added");
                    // Twenty steps of 5 points each reach exactly 100. A step inserted into the
                    // sequence needs these values spread again to keep that total.
                    indicator?.OverallProgressValue(5);

                    // Incrementing moves the next step to the page after the one just returned.
                    // Without it, two steps would receive the same page number.
                    pagecount++;
                    var featurepagecount = await ExportSiteFeature(cts, pagecount);
                    hyperlinkReferences.Clear();
                    indicator?.Action("Site Features Added");
                    indicator?.OverallProgressValue(10);

                    featurepagecount++;
                    var siteFieldPage = await ExportSiteFields(cts, featurepagecount);
                    hyperlinkReferences.Clear();
                    indicator?.Action("Site Columns Added");
                    indicator?.OverallProgressValue(15);

                    siteFieldPage++;
                    var sitegrouppage = await ExportSiteGroups(cts, siteFieldPage);
                    hyperlinkReferences.Clear();
                    indicator?.Action("Site Groups Added");
                    indicator?.OverallProgressValue(20);

                    sitegrouppage++;
                    var sitecontentypepage = await ExportSiteContentTypes(cts, sitegrouppage);
                    hyperlinkReferences.Clear();
                    indicator?.Action("Site Content Types Added");
                    indicator?.OverallProgressValue(25);

                    sitecontentypepage++;
                    var userPaggecount = await ExportSiteUsers(cts, sitecontentypepage);
                    hyperlinkReferences.Clear();
                    indicator?.Action("Site Users Added");
                    indicator?.OverallProgressValue(30);

                    userPaggecount++;
                    var siteTemplatepagecount = await ExportSiteTemplates(cts, userPaggecount);
                    hyperlinkReferences.Clear();
                    indicator?.Action("Site Templates Added");
                    indicator?.OverallProgressValue(35);

                    siteTemplatepagecount++;
                    var listTemplatepagecount = await ExportListTemplates(cts, siteTemplatepagecount);
                    hyperlinkReferences.Clear();
                    indicator?.Action("List Templates Added");
                    indicator?.OverallProgressValue(40);

                    listTemplatepagecount++;
                    var siteuserpermission = await ExportSitePermissions(cts, listTemplatepagecount);
                    hyperlinkReferences.Clear();
                    indicator?.Action("Site Permissions Added");
                    indicator?.OverallProgressValue(45);

                    siteuserpermission++;
                    var sitepermissionlevelpage = await ExportSitePermissionLevels(cts, siteuserpermission);
                    hyperlinkReferences.Clear();
                    indicator?.Action("Site Permission Levels Added");
                    indicator?.OverallProgressValue(50);

                    sitepermissionlevelpage++;
                    // From this step on, each step is started on the page after the previous list
                    // step in the same way. Its returned value is incremented in turn before it is
                    // passed on.
                    var listspage = await ExportList(cts, sitepermissionlevelpage);
                    hyperlinkReferences.Clear();
                    indicator?.Action("Lists Added");
                    indicator?.OverallProgressValue(55);

                    listspage++;
                    var listcontenttypepage = await ExportListContentType(cts, listspage);
                    hyperlinkReferences.Clear();
                    indicator?.Action("List Content Types Added");
                    indicator?.OverallProgressValue(60);

                    listcontenttypepage++;
                    var listcolumnspage = await ExportListColumns(cts, listcontenttypepage);
                    hyperlinkReferences.Clear();
                    indicator?.Action("List Columns Added");
                    indicator?.OverallProgressValue(65);

                    listcolumnspage++;
                    var listeventreceiverspages = await ExportListEventRecievers(cts, listcolumnspage);
                    hyperlinkReferences.Clear();
                    indicator?.Action("List Event Recievers Added");
                    indicator?.OverallProgressValue(70);

                    listeventreceiverspages++;
                    var listformspage = await ExportListForms(cts, listeventreceiverspages);
                    hyperlinkReferences.Clear();
                    indicator?.Action("List Forms Added");
                    indicator?.OverallProgressValue(75);

                    listformspage++;
                    var listuseractionspage = await ExportListUserCustomActions(cts, listformspage);
                    hyperlinkReferences.Clear();
                    indicator?.Action("List User Custom Actions Added");
                    indicator?.OverallProgressValue(80);

                    listuseractionspage++;
                    var listviewspage = await ExportListViews(cts, listuseractionspage);
                    hyperlinkReferences.Clear();
                    indicator?.Action("List Views Added");
                    indicator?.OverallProgressValue(85);

                    listviewspage++;
                    var workflowpage = await ExportListWorkflows(cts, listviewspage);
                    hyperlinkReferences.Clear();
                    indicator?.Action("List Workflows Added");
                    indicator?.OverallProgressValue(90);

                    workflowpage++;
                    var listuserpermissionpage = await ExportListPermissions(cts, workflowpage);
                    hyperlinkReferences.Clear();
                    indicator?.Action("List Permissions Added");
                    indicator?.OverallProgressValue(95);

                    listuserpermissionpage++;
                    // Last step in the chain. Its returned page number is not used afterwards, and
                    // hyperlinkReferences is not cleared after it.
                    var listcontentmetadatapage = await ExportListContentMetadata(cts, listuserpermissionpage);
                    indicator?.Action("List Content Metadatas Added");
                    indicator?.OverallProgressValue(100);
                }
            }
            catch (Exception ex)
            {
                // A failure in any step, including a cancellation exception thrown from inside a
                // step, ends up here. Later steps are skipped and the indicator stays at the last
                // percentage reached. The awaited task then completes without an exception.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareSiteExport()", ex);
            }
        }
    }
}
