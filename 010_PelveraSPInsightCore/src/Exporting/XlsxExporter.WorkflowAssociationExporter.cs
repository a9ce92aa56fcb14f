/*
 * Exports the workflow associations of one list into an Excel workbook, reading them through the
 * enclosing XlsxExporter's dbContext and filtering by its jobId and parentUniqueId. For a
 * container exporter, ListWorkflowAssociationExport adds the row count to the statistics, writes a
 * Summary sheet and then a separate List Workflows sheet with object type 1. Otherwise it writes
 * the rows as one transposed summary page. CompareListWorkflowsExport also writes that page,
 * passing an execution count derived from the jobId, and logs rather than rethrows any failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Pelvera.SPInsight.Core.Models.ViewModels;
using DataTable = System.Data.DataTable;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models;
using System.Data.Entity;
using System.Data;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Like the user custom action exporter, it keeps only the owning XlsxExporter, whose
        /// fields carry all state between calls.
        /// </summary>
        private class WorkflowAssociationExporter
        {
            private XlsxExporter exporter;

            public WorkflowAssociationExporter(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }

            public async Task ListWorkflowAssociationExport(Dictionary<string, int?> statisticsdictionary,
            Dictionary<string, string> summarydictionary, CancellationToken cts)
            {
                // Returning here, before any sheet is written, leaves the workbook untouched when
                // cancellation was already requested.
                if (cts.IsCancellationRequested)
                    return;

                //Export Statistics
                if (exporter.indicator != null)
                    exporter.indicator.Message("Adding to summary...");

                if (exporter.IsContainer)
                {
                    // The query is deferred: Count() below runs it once and
                    // UpdateExcelDifferentSheet enumerates it again, so the database is read
                    // twice.
                    var listWorkflowAssociations = exporter.dbContext.WorkflowAssociations.AsNoTracking().Where(s => s.List.JobId == exporter.jobId && s.List.uniqueId == exporter.parentUniqueId).AsEnumerable().Select(workflowassociation => new
                        WorkflowAssociationViewModel(workflowassociation));

                    // The counts go into the exporter's own statistics dictionary, while
                    // CreateExcelDocument below receives the statisticsdictionary parameter.
                    exporter.statisticsdictionary.Add("Statistics", 0);
                    // The workflow count is stored under the workflow association label; Add
                    // throws on a duplicate or null label.
                    exporter.statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.WorkflowAssociation).FirstOrDefault().Value,
                        listWorkflowAssociations.Count());

                    exporter.CreateExcelDocument<WorkflowAssociationViewModel>("Summary", null, statisticsdictionary, summarydictionary,
                        exporter.indicator != null ? (Action<string>)((statusText) => exporter.indicator.Message(statusText)) : null, cts);

                    if (exporter.indicator != null)
                        exporter.indicator.Action("Summary Page Added");
                    //Export ListWorkflowAssociations
                    var objectType = 1;

                    if (exporter.indicator != null)
                        exporter.indicator.OverallProgressValue(10);

                    // Object type 1 is what this exporter passes for workflow rows; the user
                    // custom action exporter passes 2 to the same method.
                    exporter.UpdateExcelDifferentSheet("List Workflows", listWorkflowAssociations, objectType, cts,
                        exporter.indicator != null ? (Action<string>)((statusText) => exporter.indicator.Message(statusText)) : null);


                    if (exporter.indicator != null)
                    {
                        exporter.indicator.OverallProgressValue(100);

                        exporter.indicator.Action("List Workflows Added");
                        exporter.indicator.Action("Export Completed");
                    }
                    // Returning skips the transposed single-page export below.
                    return;
                }

                var workflowAssociations = exporter.dbContext.WorkflowAssociations.AsNoTracking().Where(s => s.List.JobId == exporter.jobId && s.List.uniqueId == exporter.parentUniqueId)
                    .AsEnumerable()
                    .Select(workflowassociation => new WorkflowAssociationViewModel(workflowassociation));
                // ToList materialises the rows once. Null is passed where
                // CompareListWorkflowsExport passes its execution count.
                var workflowAssociationsTable = exporter.GenerateTransposedTable(workflowAssociations.ToList(), null);
                var dataReader = workflowAssociationsTable.CreateDataReader();

                await exporter.CreateSummaryPage("List Workflows", dataReader, null, summarydictionary, cts,
                    exporter.indicator != null ? (Action<string>)((statusText) => exporter.indicator.Message(statusText)) : null);

                if (exporter.indicator != null)
                {
                    exporter.indicator.Action("List Workflows Added");
                    exporter.indicator.OverallProgressValue(100);
                }
            }


            /// <summary>
            /// Unlike ListWorkflowAssociationExport, it has no container branch and uses the
            /// exporter's own summarydictionary. Any exception is logged and swallowed, so the task
            /// completes normally.
            /// </summary>
            public async Task CompareListWorkflowsExport(CancellationToken cts)
            {
                try
                {
                    using (var ctx = new SharePointContext(exporter.connectionString))
                    {
                        if (cts.IsCancellationRequested)
                            return;

                        //Export Statistics
                        if (exporter.indicator != null)
                            exporter.indicator.Message("Adding to summary...");

                        var listWorkflowAssociations =
                            exporter.dbContext.WorkflowAssociations.AsNoTracking().Where(s => s.List.JobId == exporter.jobId && s.List.uniqueId == exporter.parentUniqueId)
                            .AsEnumerable()
                            .Select(workflowassociation => new WorkflowAssociationViewModel(workflowassociation));

                        // An odd jobId gives 2 and an even one gives 1. For example, jobId 7 has
                        // remainder 1, so it gets 2, and jobId 4 gets 1. A negative odd jobId such
                        // as -3 has remainder -1 in C#, so it also gets 1.
                        var executionCount = ((exporter.jobId % 2 == 1)) ? 2 : 1;
                        var workflowAssociation = listWorkflowAssociations.ToList();
                        var listWorkflowAssociations1 = exporter.GenerateTransposedTable(workflowAssociation, executionCount);
                        var dataReader1 = listWorkflowAssociations1.CreateDataReader();
                        // The page is built from a DataReader over the transposed table, which
                        // carries the execution count chosen above.
                        await exporter.CreateSummaryPage("List Workflows", dataReader1, null, exporter.summarydictionary, cts, (statusText) =>
                                  {
                                      // Kept inside the lambda so a missing indicator only drops
                                      // messages, as the later Action calls do.
                                      if (exporter.indicator != null)
                                          exporter.indicator.Message(statusText);
                                  });


                        if (exporter.indicator != null)
                        {
                            exporter.indicator.Action("List Workflows Added");
                            exporter.indicator.OverallProgressValue(100);
                        }
                    }
                }
                catch (Exception e)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", e);
                }
            }
        }
    }
}
