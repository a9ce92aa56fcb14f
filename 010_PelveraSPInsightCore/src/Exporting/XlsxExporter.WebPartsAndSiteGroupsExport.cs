/*
 * Exports web parts and site groups stored for a job into Excel workbooks. WebPartsExport and
 * GetSiteGroups each branch on IsContainer. In the container case they load every item under the
 * parent web, add statistics entries, build a Summary sheet with CreateExcelDocument and then
 * append a data sheet with UpdateExcelDifferentSheet. Otherwise they load only the item matching
 * uniqueId, turn it into a table and write it through CreateSummaryPage. CompareListColumnExport
 * runs ExportSiteGroups in mode 2 and then clears hyperlinkReferences; progress goes to indicator
 * when it is set, and failures are logged rather than rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Pelvera.SharePoint.Remoting;
using System.Data;
using Pelvera.Windows.Application.Logging;
using System.Threading;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.Data.Entity;


/// <summary>
/// Exports SP metrics to Excel report file
/// </summary>
namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        #region ExportWebParts
        /// <summary>
        /// The statisticsdictionary argument is changed in place. Dictionary.Add throws on a key
        /// that is already there, and that exception is caught below, so callers should pass a
        /// fresh dictionary.
        /// </summary>
        public async Task WebPartsExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            try
            {
                // Cancellation is checked only here. After this point the token only reaches the
                // called export helpers.
                if (cts.IsCancellationRequested)
                    return;

                IEnumerable<WebPartsViewModel> webpartslist;
                if (IsContainer)
                {
                    // AsEnumerable moves the view-model mapping into memory. The sequence stays
                    // lazy, so Count() and UpdateExcelDifferentSheet each enumerate it and run the
                    // query again.
                    webpartslist = (from s in dbContext.WebParts.AsNoTracking() where s.Group.Web.JobId == jobId && s.Group.Web.uniqueId == parentUniqueId select s).AsEnumerable().Select<WebPart, WebPartsViewModel>(webpart => new WebPartsViewModel(webpart));

                    statisticsdictionary.Add("Statistics", 0);
                    // The key is the label mapped to SPTreeNodeType.WebPart and the value is the
                    // row count. For example, 12 matching web parts give that label the value 12.
                    statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.WebPart).FirstOrDefault().Value, webpartslist.Count());
                    // The callback forwards status text to indicator.Message. When there is no
                    // indicator it passes a null Action instead.
                    CreateExcelDocument<WebPartsViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? (statusText) => { indicator.Message(statusText); } : (Action<string>)null, cts);
                    if (indicator != null)
                    {
                        indicator.Action("Summary Page Added");
                        indicator.OverallProgressValue(20);
                    }
                    // Runs after CreateExcelDocument so the workbook and Summary sheet already
                    // exist when the WebParts sheet is written.
                    UpdateExcelDifferentSheet("WebParts", webpartslist, 2, cts, indicator != null ? (statusText) => { indicator.Message(statusText); } : (Action<string>)null);
                    if (indicator != null)
                    {
                        indicator.OverallProgressValue(100);
                        indicator.Action("WebParts Added");
                        indicator.Action("Export Completed");
                    }
                }
                else
                {
                    // The extra filter on Group.uniqueId narrows the export to web parts of one
                    // group within the parent web.
                    webpartslist = (from s in dbContext.WebParts.AsNoTracking() where s.Group.Web.JobId == jobId && s.Group.Web.uniqueId == parentUniqueId && s.Group.uniqueId == uniqueId select s).AsEnumerable().Select<WebPart, WebPartsViewModel>(webpart => new WebPartsViewModel(webpart));
                    // ToList runs the query once. The resulting table is then streamed to
                    // CreateSummaryPage through a DataTableReader.
                    DataTable webpartstable = GenerateTransposedTable(webpartslist.ToList());
                    DataTableReader dataReader = webpartstable.CreateDataReader();
                    await CreateSummaryPage("Webparts", dataReader, null, summarydictionary, cts, indicator != null ? (statusText) => { indicator.Message(statusText); } : (Action<string>)null);
                    if (indicator != null)
                    {
                        indicator.Action("WebParts Added");
                        indicator.OverallProgressValue(100);
                    }
                }
            }
            catch (Exception ex)
            {
                // Every exception, including ones caused by cancellation, ends here. The caller
                // gets a task that completes normally.
                _errorLog.WriteToLog("xlsxExporter", "WebPartExport()", ex);
            }
        }

        #endregion

        #region ExportSiteGroups
        public async Task CompareListColumnExport(CancellationToken cts)
        {
            try
            {
                // Any early return or exception still disposes the context through the using
                // block.
                using (SharePointContext ot = new SharePointContext(connectionString))
                {
                    if (cts.IsCancellationRequested)
                        return;

                    int exportMode = 2;
                    if (indicator != null)
                    {
                        indicator.Action("Export Started");
                        indicator.OverallProgressValue(20);
                    }
                    // exportMode is forwarded unchanged to ExportSiteGroups.
                    await ExportSiteGroups(cts, exportMode);
                    // Cleared after the export so hyperlink references collected here do not carry
                    // into a later export.
                    hyperlinkReferences.Clear();
                    if (indicator != null)
                    {
                        indicator.Action("Site Groups Added");
                        indicator.OverallProgressValue(70);
                    }
                }
            }
            catch (Exception ex)
            {
                // Logs through ErrorLog.ActiveErrorLogWriter, whereas the other methods use
                // _errorLog.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
            }
        }
        #endregion

        #region ExportSiteGroups
        public async Task GetSiteGroups(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            try
            {
                if (cts.IsCancellationRequested)
                    return;

                IEnumerable<GroupViewModel> groupslist;

                if (IsContainer)
                {
                    groupslist = (from s in dbContext.Groups.AsNoTracking() where s.Web.JobId == jobId && s.Web.uniqueId == parentUniqueId select s).AsEnumerable().Select<Group, GroupViewModel>(group => new GroupViewModel(group));

                    // These entries go to the instance field this.statisticsdictionary, not to the
                    // parameter of the same name that is passed to CreateExcelDocument.
                    this.statisticsdictionary.Add("Statistics", 0);
                    this.statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.Group).FirstOrDefault().Value, groupslist.Count());
                    // The callback ignores its status text and always reports the fixed action
                    // "Summary Page Added".
                    CreateExcelDocument<GroupViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? (statusText) => { indicator.Action("Summary Page Added"); } : (Action<string>)null, cts);
                    if (indicator != null)
                    {
                        indicator.Action("Summary Page Added");
                        indicator.OverallProgressValue(10);
                    }
                    // This callback likewise ignores its argument and reports "Groups Added" for
                    // every status update.
                    UpdateExcelDifferentSheet("Groups", groupslist, 2, cts, indicator != null ? (statusText) => { indicator.Action("Groups Added"); } : (Action<string>)null);
                    if (indicator != null)
                    {
                        indicator.OverallProgressValue(100);
                        indicator.Action("Groups Added");
                        indicator.Action("Export Completed");
                    }
                }
                else
                {
                    // Adding s.uniqueId == uniqueId limits the result to the one group selected,
                    // so the transposed table holds at most its rows.
                    groupslist = (from s in dbContext.Groups.AsNoTracking() where s.Web.JobId == jobId && s.Web.uniqueId == parentUniqueId && s.uniqueId == uniqueId select s).AsEnumerable().Select<Group, GroupViewModel>(group => new GroupViewModel(group));

                    DataTable listcolumngrouptable = GenerateTransposedTable(groupslist.ToList());
                    DataTableReader dataReader = listcolumngrouptable.CreateDataReader();
                    await CreateSummaryPage("Groups", dataReader, null, summarydictionary, cts, indicator != null ? (statusText) => { indicator.Message(statusText); } : (Action<string>)null);
                    if (indicator != null)
                    {
                        indicator.Action("Groups Added");
                        indicator.OverallProgressValue(100);
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged under the label ExportSiteGroups().
                _errorLog.WriteToLog("xlsxExporter", "ExportSiteGroups()", ex);
            }
        }
        #endregion
    }
}
