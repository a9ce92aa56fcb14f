/*
 * Exports the user custom actions and views of one list to an Excel workbook. Each query keeps
 * only rows whose list matches the current jobId and parentUniqueId. Each query result is then
 * wrapped in view models. In container mode, a statistics dictionary is filled first and used to
 * build a "Summary" sheet, and the rows are then written to a separate named sheet. Otherwise, the
 * rows are transposed into a DataTable and passed by reader to a summary page. Progress messages
 * and actions are reported through the shared indicator.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Cancellation is checked only on entry. The later steps get the token and handle it
        /// themselves.
        /// </summary>
        public async Task ListUserCustomerActionExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            if (!cts.IsCancellationRequested)
            {
                IEnumerable<UserCustomActionViewModel> resulttArray;
                // IsContainer picks the layout: a summary sheet plus a detail sheet, or a single
                // transposed summary page.
                if (IsContainer)
                {
                    // AsEnumerable lets Entity Framework translate the Where into the store query,
                    // while the view-model constructor runs in memory. Because the sequence is
                    // deferred, each enumeration queries again.
                    resulttArray =
                     context.UserCustomActions.AsNoTracking().Where(
                         s => s.List.JobId == jobId && s.List.uniqueId == parentUniqueId)
                       .AsEnumerable().Select(s => new UserCustomActionViewModel(s));
                    // Dictionary.Add throws ArgumentException if a key is already present, so a
                    // caller must pass a dictionary that does not yet hold these keys.
                    statisticsdictionary.Add("Statistics", 0);
                    // The key is the display label mapped to UserCustomAction; with 5 matching
                    // actions, this adds label→5 after "Statistics"→0. Count() runs the query
                    // here.
                    statisticsdictionary.Add(
                         sptreeNodedictionary.Where(
                         m => m.Key == SPTreeNodeType.UserCustomAction).FirstOrDefault().Value,
                        resulttArray.Count());

                    // The summary sheet is created from the two dictionaries before the detail
                    // sheet is written. Progress is set to 12 after this step.
                    CreateExcelDocument<UserCustomActionViewModel>("Summary", null, statisticsdictionary, summarydictionary, (statusText) => indicator.Message(statusText), cts, null);
                    indicator.Action("Summary Page Added");
                    indicator.OverallProgressValue(12);
                    // Writes the view models to the "User Custom Actions" sheet, which enumerates
                    // the deferred query again.
                    UpdateExcelDifferentSheet("User Custom Actions", resulttArray,
              2, cts, (statusText) => indicator.Message(statusText), null);
                    indicator.OverallProgressValue(100);
                    indicator.Action("User Custom Actions Added");
                }
                else
                {
                    // Same filter as the container branch, but the result is fully materialized by
                    // ToList before transposing.
                    resulttArray =
                         context.UserCustomActions.AsNoTracking().Where(
                             s => s.List.JobId == jobId && s.List.uniqueId == parentUniqueId)
                           .AsEnumerable().Select(s => new UserCustomActionViewModel(s));
                    // Each view model becomes a column of the transposed table, so properties read
                    // as rows on the summary page.
                    DataTable resultTable =
                  GenerateTransposedTable<UserCustomActionViewModel>(resulttArray.ToList(), null);
                    // The reader streams the transposed table into CreateSummaryPage, which is
                    // awaited before progress reaches 100.
                    DataTableReader treader = resultTable.CreateDataReader();
                    await CreateSummaryPage("User Custom Actions", treader, null, summarydictionary, cts, (statusText) => indicator.Message(statusText));
                    indicator.Action("User Custom Actions Added");
                    indicator.OverallProgressValue(100);
                }
            }
        }
        /// <summary>
        /// Compare-mode variant, which merges the same transposed custom-action data into the
        /// comparison summary page rather than creating a new one.
        /// </summary>
        public async Task CompareListUserCustomActionExport(CancellationToken cts)
        {
            if (!cts.IsCancellationRequested)
            {
                IEnumerable<UserCustomActionViewModel> resulttArray =
                  context.UserCustomActions.AsNoTracking().Where(
                      s => s.List.JobId == jobId && s.List.uniqueId == parentUniqueId)
                    .AsEnumerable().Select(s => new UserCustomActionViewModel(s));
                DataTable resultTable =
                   GenerateTransposedTable<UserCustomActionViewModel>(resulttArray.ToList(), null);
                DataTableReader treader = resultTable.CreateDataReader();
                // The sheet name "User Custom Actions" is passed so the compare page can label
                // this block.
                await UpdateCompareSummaryPage("User Custom Actions", (statusText) => indicator.Message(statusText), cts, treader, null);
                indicator.Action("User Custom  Actions Added");
                indicator.OverallProgressValue(100);
            }


        }

        #region Public Methods and Operators

        public async Task CompareListColumnExport(CancellationToken cts)
        {

            // Any exception during the export is written to the error log and not rethrown, so the
            // returned task completes normally.
            try
            {
                using (SharePointContext shareContext = new SharePointContext(connectionString))
                {
                    if (!cts.IsCancellationRequested)
                    {

                        // The scope value 2 is passed unchanged to the ExportListViews overload
                        // that takes a scope.
                        int scope = 2;
                        await ExportListViews(cts, scope);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);

            }
        }
        #endregion
        #region Private List View
        /// <summary>
        /// Mirrors ListUserCustomerActionExport for list views, but reports to the indicator only
        /// when one is set.
        /// </summary>
        private async Task ExportListViews(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
        {
            if (!cts.IsCancellationRequested)
            {
                IEnumerable<ListViewViewModel> resulttArray;
                // Container mode reports 10 after the summary sheet, where the custom-action
                // export reports 12.
                if (IsContainer)
                {
                    resulttArray =
              context.ListViews.AsNoTracking().Where(
                  s => s.List.JobId == jobId && s.List.uniqueId == parentUniqueId)
                .AsEnumerable().Select(s => new ListViewViewModel(s));
                    // Both keys are added to the parameter dictionary that CreateExcelDocument
                    // below receives.
                    statisticsdictionary.Add("Statistics", 0);
                    // The label mapped to ListView becomes the key; if no entry matched, the
                    // default pair's Value would be used as the key.
                    statisticsdictionary.Add(
                         sptreeNodedictionary.Where(
                         m => m.Key == SPTreeNodeType.ListView).FirstOrDefault().Value,
                        resulttArray.Count());

                    // The status callback is passed only when an indicator exists, and the
                    // indicator calls that follow are guarded the same way.
                    CreateExcelDocument<ListViewViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator != null ? (Action<string>)((statusText) => indicator.Message(statusText)) : null, cts, null);
                    indicator?.Action("Summary Page Added");
                    indicator?.OverallProgressValue(10);
                    UpdateExcelDifferentSheet("List Views", resulttArray,
               2, cts, indicator != null ? (Action<string>)((statusText) => indicator.Message(statusText)) : null, null);
                    indicator?.OverallProgressValue(100);
                    indicator?.Action("List Views Added");
                    indicator?.Action("Export Completed");
                }
                else
                {
                    // This materializes the list views for the single-page transposed layout.
                    resulttArray =
               context.ListViews.AsNoTracking().Where(
                   s => s.List.JobId == jobId && s.List.uniqueId == parentUniqueId)
                 .AsEnumerable().Select(s => new ListViewViewModel(s));
                    DataTable resultTable =
                   GenerateTransposedTable<ListViewViewModel>(resulttArray.ToList(), null);
                    DataTableReader treader = resultTable.CreateDataReader();
                    // When indicator is null, a null status callback is passed to
                    // CreateSummaryPage.
                    await CreateSummaryPage("List Views", treader, null, summarydictionary, cts, indicator != null ? (Action<string>)((statusText) => indicator.Message(statusText)) : null);
                    indicator?.Action("List Views Added");
                    indicator?.OverallProgressValue(100);
                }
            }
        }
        #endregion
    }
}
