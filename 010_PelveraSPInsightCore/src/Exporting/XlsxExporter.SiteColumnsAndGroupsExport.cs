/*
 * Exports SharePoint site columns and groups stored in the database for the current job to an
 * Excel workbook, and runs the comparison export for both. For a container node, the matching rows
 * under the parent web become view models, their count goes into the statistics dictionary, and a
 * Summary sheet is written through CreateExcelDocument. A data sheet is then written through
 * UpdateExcelDifferentSheet. For a single item, the matching rows are turned into a DataTable by
 * GenerateTransposedTable and handed to CreateSummaryPage as a reader. The comparison methods open
 * a SharePointContext from connectionString, delegate to ExportSiteFields or ExportSiteGroups with
 * a category, then clear hyperlinkReferences.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using Pelvera.SPInsight.Core.Models.ViewModels;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Packaging;
using System.Collections;
using DocumentFormat.OpenXml;
using System.Threading;
using System.Data.Entity;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Linq.Expressions;
using Pelvera.Windows.Application.Logging;
using System.ServiceModel;
using Microsoft.SharePoint.Client;
using Pelvera.SharePoint.Remoting;
using System.Data.Common;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows.Forms;
using DocumentFormat.OpenXml.Office2010.Excel;
using Pelvera.Windows.Application;

namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// XlsxExporter class is used to export the SharePoint to Excel file.
    /// </summary>
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// This method is used to export the site fields to excel.
        /// </summary>
        /// <param name="statisticsdictionary"></param>
        /// <param name="summarydictionary"></param>
        /// <param name="cts"></param>
        /// <returns></returns>
        public async Task SiteColumnsExport(Dictionary<string, int?> statisticsdictionary,
            Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            // The token is checked once here and then forwarded; if it is already cancelled,
            // nothing is written and no progress is reported.
            if (!cts.IsCancellationRequested)
            {
                // IsContainer chooses between exporting every site column of the parent web and
                // exporting the one column identified by uniqueId.
                if (IsContainer)
                {
                    // AsEnumerable loads SiteColumns into memory before the where clause, so
                    // filtering and projection run as LINQ to Objects; the query is deferred and
                    // runs again each time viewmodels is enumerated, here by Count and by the
                    // sheet write.
                    IEnumerable<FieldViewModel> viewmodels = from s in dbContext.SiteColumns.AsNoTracking().AsEnumerable()
                                                             where s.Web.JobId == jobId &&
                                                             s.Web.uniqueId == parentUniqueId
                                                             select new FieldViewModel(s);
                    // Dictionary.Add throws if the caller's dictionary already holds a
                    // "Statistics" key, so a fresh dictionary is expected on each call.
                    statisticsdictionary.Add("Statistics", 0);

                    // Adds the display label for the SiteColumn node type with the number of
                    // matching columns, e.g. 5 columns gives label → 5; with no SiteColumn entry,
                    // FirstOrDefault yields a default pair whose null Value makes Add throw.
                    statisticsdictionary.Add(this.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.SiteColumn).FirstOrDefault().Value, viewmodels.Count());
                    // Builds the Summary sheet from the two dictionaries alone, with null as the
                    // data argument; the message callback exists only when an indicator is
                    // attached.
                    CreateExcelDocument<FieldViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? new Action<string>(statusText => this.indicator.Message(statusText)) : null, cts);
                    if (indicator != null)
                    {
                        this.indicator.Action("Summary Page Added");
                        // Progress moves from 10 after the summary straight to 100 once the data
                        // sheet is written.
                        this.indicator.OverallProgressValue(10);
                    }
                    // Writes every view model to the "Site Columns" sheet, passing 2 and the token
                    // through to UpdateExcelDifferentSheet.
                    UpdateExcelDifferentSheet("Site Columns", viewmodels, 2, cts, indicator != null ? new Action<string>(statusText => this.indicator.Message(statusText)) : null);

                    if (indicator != null)
                    {
                        this.indicator.OverallProgressValue(100);
                        this.indicator.Action("Site Columns Added");
                        this.indicator.Action("Export Completed");
                    }
                }
                else
                {
                    // Same filter as the container case plus the uniqueId match, narrowing the
                    // export to the selected column.
                    IEnumerable<FieldViewModel> viewmodels = from s in dbContext.SiteColumns.AsNoTracking().AsEnumerable()
                                                             where s.Web.JobId == jobId &&
                                                             s.Web.uniqueId == parentUniqueId
                                                             && s.uniqueId == uniqueId
                                                             select new FieldViewModel(s);
                    // The list is materialised before transposing, and the resulting table is read
                    // back through a DataTableReader for CreateSummaryPage.
                    DataTable viewData = GenerateTransposedTable(viewmodels.ToList());
                    DataTableReader rdr = viewData.CreateDataReader();
                    // In this branch the statistics dictionary is not used; null is passed in its
                    // place.
                    await CreateSummaryPage("Site Columns", rdr, null, summarydictionary, cts, indicator != null ? new Action<string>(statusText => this.indicator.Message(statusText)) : null);
                    if (indicator != null)
                    {
                        this.indicator.Action("Site Columns Added");
                        this.indicator.OverallProgressValue(100);
                    }
                }
            }
        }

        /// <summary>
        /// This method is used to export the site fields for comparison to excel.
        /// </summary>
        /// <param name="cts"></param>
        /// <returns></returns>
        public async Task CompareSiteColumnsExport(CancellationToken cts)
        {
            try
            {
                // The context is disposed when the using block ends, including when
                // ExportSiteFields throws.
                using (SharePointContext remoteContext = new SharePointContext(connectionString))
                {
                    if (!cts.IsCancellationRequested)
                    {
                        // Category 2 is passed straight to ExportSiteFields.
                        int category = 2;
                        if (indicator != null)
                        {
                            this.indicator.Action("Export Started");
                            this.indicator.OverallProgressValue(20);
                        }
                        await ExportSiteFields(cts, category);
                        // hyperlinkReferences is instance state, so clearing it stops entries
                        // gathered by this export from carrying into the next export on the same
                        // object.
                        this.hyperlinkReferences.Clear();
                        if (indicator != null)
                        {
                            this.indicator.Action("Site Columns Added");
                            this.indicator.OverallProgressValue(70);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, including a cancellation exception from the awaited export, is
                // logged and not rethrown, so the caller sees a completed task.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
            }
        }

        /// <summary>
        /// This method is used to export the group to excel.
        /// </summary>
        /// <param name="statisticsdictionary"></param>
        /// <param name="summarydictionary"></param>
        /// <param name="cts"></param>
        /// <returns></returns>
        public async Task GroupsExport(Dictionary<string, int?> statisticsdictionary,
            Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            if (!cts.IsCancellationRequested)
            {
                if (IsContainer)
                {
                    // The group query works the same way as the site column query: in-memory
                    // filtering by job and parent web, deferred and enumerated twice.
                    IEnumerable<GroupViewModel> viewmodels = from @group in this.dbContext.Groups.AsNoTracking().AsEnumerable()
                                                             where @group.Web.JobId == jobId &&
                                                             @group.Web.uniqueId == parentUniqueId
                                                             select new GroupViewModel(@group);
                    statisticsdictionary.Add("Statistics", 0);

                    // Requires a Group entry in sptreeNodedictionary; its label becomes the key
                    // and the group count the value, e.g. 3 groups gives label → 3.
                    statisticsdictionary.Add(this.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.Group).FirstOrDefault().Value, viewmodels.Count());
                    // Summary sheet first, with null as the data argument; it must exist before
                    // the Groups sheet is added.
                    CreateExcelDocument<GroupViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? new Action<string>(statusText => this.indicator.Message(statusText)) : null, cts);
                    if (indicator != null)
                    {
                        this.indicator.Action("Summary Page Added");
                        this.indicator.OverallProgressValue(10);
                    }
                    // Writes all group view models to the "Groups" sheet, passing 2 and the token
                    // through.
                    UpdateExcelDifferentSheet("Groups", viewmodels, 2, cts, indicator != null ? new Action<string>(statusText => this.indicator.Message(statusText)) : null);
                    if (indicator != null)
                    {
                        this.indicator.OverallProgressValue(100);
                        this.indicator.Action("Groups Added");
                        this.indicator.Action("Export Completed");
                    }
                }
                else
                {
                    // Adds the uniqueId match so only the selected group is exported.
                    IEnumerable<GroupViewModel> viewmodels = from @group in this.dbContext.Groups.AsNoTracking().AsEnumerable()
                                                             where @group.Web.JobId == jobId &&
                                                             @group.Web.uniqueId == parentUniqueId
                                                             && @group.uniqueId == uniqueId
                                                             select new GroupViewModel(@group);
                    // The single group is turned into a table and streamed to CreateSummaryPage;
                    // statistics are not used here.
                    DataTable viewData = GenerateTransposedTable(viewmodels.ToList());
                    DataTableReader rdr = viewData.CreateDataReader();
                    await CreateSummaryPage("Groups", rdr, null, summarydictionary, cts, indicator != null ? new Action<string>(statusText => this.indicator.Message(statusText)) : null);
                    if (indicator != null)
                    {
                        this.indicator.Action("Groups Added");
                        this.indicator.OverallProgressValue(100);
                    }
                }
            }
        }
        /// <summary>
        /// This method is used to export the group to excel.
        /// </summary>
        /// <param name="cts"></param>
        /// <returns></returns>
        public async Task CompareSiteGroupsExport(CancellationToken cts)
        {
            try
            {
                using (SharePointContext remoteContext = new SharePointContext(connectionString))
                {
                    if (!cts.IsCancellationRequested)
                    {
                        // Unlike the column comparison, the category is stored in the
                        // localCategory field before it is passed, so the value 1 stays on the
                        // instance afterwards.
                        this.localCategory = 1;
                        if (indicator != null)
                        {
                            this.indicator.Action("Export Started");
                            this.indicator.OverallProgressValue(20);
                        }
                        // ExportSiteGroups is awaited inside the using block, so the context stays
                        // open for the whole export.
                        await ExportSiteGroups(cts, localCategory);
                        this.hyperlinkReferences.Clear();
                        if (indicator != null)
                        {
                            this.indicator.Action("Site Columns Added");
                            this.indicator.OverallProgressValue(70);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and swallowed here as well.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
            }
        }
    }
}
