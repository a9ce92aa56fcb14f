/*
 * Exports a list's column metadata to a workbook, and holds small helpers for list-form exports.
 * In container mode, the list's columns become a summary sheet plus a column sheet. Otherwise, the
 * matching columns are transposed into a table and written as a summary page. Both nested classes
 * reach the outer exporter's database context, identifiers and optional progress indicator through
 * the exporter reference they hold.
 */
using System.Linq;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : System.IDisposable
    {
        private partial class ay
        {
            public async System.Threading.Tasks.Task ListColumnsExport(System.Collections.Generic.Dictionary<string, System.Nullable<int>> statisticsdictionary, System.Collections.Generic.Dictionary<string, string> summarydictionary, System.Threading.CancellationToken cts)
            {
                // Cancellation is checked only here. Once the export starts, stopping it is left
                // to the token passed into the workbook calls.
                if (cts.IsCancellationRequested)
                {
                    return;
                }

                if (this.exporter.IsContainer)
                {
                    // The query is deferred, and AsEnumerable makes the projection run in memory.
                    // Each enumeration of fields, such as Count below and the sheet write, runs
                    // the database query again.
                    System.Collections.Generic.IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel> fields = this.exporter.dbContext.ListColumns.AsNoTracking()
                        .Where(s => s.List.JobId == this.exporter.jobId && s.List.uniqueId == this.exporter.parentUniqueId)
                        .AsEnumerable()
                        .Select<Pelvera.SPInsight.Core.Models.DataModels.ListColumn, Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel>(XlsxExporter.ay.bvq);

                    // Dictionary.Add throws if either key already exists, so this branch can run
                    // only once per exporter instance. A key of "Statistics" maps to 0, and the
                    // tree node's value maps to the column count, e.g. 12 for a list with twelve
                    // columns.
                    this.exporter.statisticsdictionary.Add("Statistics", 0);
                    // FirstOrDefault returns a default pair with a null Value when no tree node
                    // matches, and Add then throws on the null key.
                    this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(XlsxExporter.ay.bvr).FirstOrDefault().Value, fields.Count());

                    // The status callback is passed only when an indicator exists, and the lines
                    // that follow call the indicator only when it is set.
                    this.exporter.CreateExcelDocument<Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel>("Summary", null, statisticsdictionary, summarydictionary, this.exporter.indicator != null ? new System.Action<string>(this.bvs) : null, cts, null);
                    this.exporter.indicator?.Action("Summary Page Added");
                    // Progress is 10 after the summary page and 100 after the columns sheet.
                    this.exporter.indicator?.OverallProgressValue(10);

                    // The value 2 is passed as the target sheet argument, after the "Summary"
                    // sheet created above.
                    this.exporter.UpdateExcelDifferentSheet<Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel>("List Columns", fields, 2, cts, this.exporter.indicator != null ? new System.Action<string>(this.bvt) : null, null);
                    this.exporter.indicator?.OverallProgressValue(100);
                    this.exporter.indicator?.Action("List Columns Added");
                    this.exporter.indicator?.Action("Export Completed");
                    return;
                }

                // Unlike the container query, this one also matches the column's own unique id, so
                // only the selected column or columns are exported.
                System.Collections.Generic.IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel> columns = this.exporter.dbContext.ListColumns.AsNoTracking()
                    .Where(s => s.List.JobId == this.exporter.jobId && s.List.uniqueId == this.exporter.parentUniqueId && s.uniqueId == this.exporter.uniqueId)
                    .AsEnumerable()
                    .Select<Pelvera.SPInsight.Core.Models.DataModels.ListColumn, Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel>(XlsxExporter.ay.bvu);

                // The transposed table is read back through a DataTableReader because
                // CreateSummaryPage takes a reader rather than a list.
                System.Data.DataTable table = this.exporter.GenerateTransposedTable<Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel>(columns.ToList(), null);
                System.Data.DataTableReader reader = table.CreateDataReader();

                await this.exporter.CreateSummaryPage("List Columns", reader, null, summarydictionary, cts, this.exporter.indicator != null ? new System.Action<string>(this.bvv) : null);
                this.exporter.indicator?.Action("List Columns Added");
                this.exporter.indicator?.OverallProgressValue(100);
            }

            public async System.Threading.Tasks.Task CompareListColumnExport(System.Threading.CancellationToken cts)
            {
                try
                {
                    // The context is created from the exporter's connection string and disposed
                    // when the block exits, including after an early return.
                    using (Pelvera.SPInsight.Core.Models.DataModels.SharePointContext context = new Pelvera.SPInsight.Core.Models.DataModels.SharePointContext(this.exporter.connectionString))
                    {
                        // A token cancelled before this point ends the export silently, without
                        // throwing.
                        if (cts.IsCancellationRequested)
                        {
                            return;
                        }
                        int exportType = 2;
                        // Export type 2 is the value this comparison path supplies to
                        // ExportListColumns.
                        await this.exporter.ExportListColumns(cts, exportType);
                    }
                }
                catch (System.Exception ex)
                {
                    // Every exception is logged and swallowed, so the returned task completes
                    // normally even when the export failed.
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
                }
            }
        }

        private partial class az
        {
            private XlsxExporter exporter;

            /// <summary>
            /// These static fields have the delegate types of bwa, bwb and bwe.
            /// </summary>
            private static System.Func<Pelvera.SPInsight.Core.Models.DataModels.ListForm, Pelvera.SPInsight.Core.Models.ViewModels.ListFormViewModel> bvx;

            private static System.Func<System.Collections.Generic.KeyValuePair<SPTreeNodeType, string>, bool> bvy;

            private static System.Func<Pelvera.SPInsight.Core.Models.DataModels.ListForm, Pelvera.SPInsight.Core.Models.ViewModels.ListFormViewModel> bvz;

            public az(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }

            private static Pelvera.SPInsight.Core.Models.ViewModels.ListFormViewModel bwa(Pelvera.SPInsight.Core.Models.DataModels.ListForm listform)
            {
                return new Pelvera.SPInsight.Core.Models.ViewModels.ListFormViewModel(listform);
            }

            private static bool bwb(System.Collections.Generic.KeyValuePair<SPTreeNodeType, string> m)
            {
                // This matches tree-node entries whose key is the list-form node type.
                return m.Key == SPTreeNodeType.ListForm;
            }

            private void bwc(string statusText)
            {
                // The indicator is dereferenced without a null check, so this callback must only
                // be used while an indicator is set. The same holds for bwd and bwf.
                this.exporter.indicator.Message(statusText);
            }

            private void bwd(string statusText)
            {
                this.exporter.indicator.Message(statusText);
            }

            private static Pelvera.SPInsight.Core.Models.ViewModels.ListFormViewModel bwe(Pelvera.SPInsight.Core.Models.DataModels.ListForm listform)
            {
                return new Pelvera.SPInsight.Core.Models.ViewModels.ListFormViewModel(listform);
            }

            private void bwf(string statusText)
            {
                this.exporter.indicator.Message(statusText);
            }
        }
    }
}
