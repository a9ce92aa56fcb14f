/*
 * Nested comparer classes of XlsxExporter each drive one kind of list export through the
 * exporter's own methods and shared state: its connection string, optional progress indicator,
 * hyperlink references, database context, job and parent ids, and statistics dictionaries. The
 * permission and content-metadata comparers open a SharePointContext, report progress, run the
 * matching exporter export with a parent id of 2, and clear the hyperlink references afterward.
 * The workflow comparer exports workflow associations for the exporter's job and parent list. It
 * writes either a summary workbook plus a data sheet or a single transposed summary page. Every
 * progress call is skipped when no indicator is set.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Forms;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.Windows.Application.Logging;
using System.Threading;
using System.Threading.Tasks;
using System.Data;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        private class ListPermissionComparer
        {
            /// <summary>
            /// Back-reference through which every field and method used below is reached; set once
            /// by the constructor.
            /// </summary>
            private XlsxExporter exporter;
            public ListPermissionComparer(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }


            public async Task CompareListPermissionExport(CancellationToken cts)
            {
                try
                {
                    // The context is disposed when the block exits, including when the export
                    // throws; the export call itself is not handed this context.
                    using (var spcontext = new SharePointContext(this.exporter.connectionString))
                    {
                        // Cancellation is checked only here, before any work; after this point the
                        // token is just passed down to the export.
                        if (!cts.IsCancellationRequested)
                        {
                            // Fixed parent id handed to the export; the exporter's own
                            // parentUniqueId field is not used on this path.
                            int parentUniqueId = 2;

                            if (this.exporter.indicator != null)
                            {
                                this.exporter.indicator.Action("Export Started");
                                // Progress runs 20 before the export and 70 after it; this method
                                // never reports completion.
                                this.exporter.indicator.OverallProgressValue(20);
                            } 

                            await this.exporter.ExportListPermissions(cts, parentUniqueId);
                            // Empties the exporter's shared hyperlink collection after the export,
                            // so any later export on the same exporter starts with none.
                            this.exporter.hyperlinkReferences.Clear();

                            if (this.exporter.indicator != null)
                            {
                                this.exporter.indicator.Action("List Permissions Added");
                                this.exporter.indicator.OverallProgressValue(70);
                            }

                        }
                    }
                }
                catch (Exception ex)
                {
                    // Every exception, including a cancellation thrown from the export, is logged
                    // and swallowed, so the awaiting caller always completes normally.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
                }
            }
        }

        private class ListContentMetadataComparer
        {
            private XlsxExporter exporter;
            public ListContentMetadataComparer(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }


            public async Task CompareListContentMetadataExport(CancellationToken cts)
            {
                try
                {
                    using (var spcontext = new SharePointContext(this.exporter.connectionString))
                    {
                        if (!cts.IsCancellationRequested)
                        {
                            // Same fixed parent id and 20/70 progress steps as the permission
                            // export; only the export method and the final message differ.
                            int parentUniqueId = 2;

                            if (this.exporter.indicator != null)
                            {
                                this.exporter.indicator.Action("Export Started");
                                this.exporter.indicator.OverallProgressValue(20);
                            }

                            await this.exporter.ExportListContentMetadata(cts, parentUniqueId);
                            // Cleared after each export, as in the permission export, so
                            // references gathered here do not reach a later export.
                            this.exporter.hyperlinkReferences.Clear();

                            if (this.exporter.indicator != null)
                            {
                                this.exporter.indicator.Action("List Content Metadata Added");
                                this.exporter.indicator.OverallProgressValue(70);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Failures are logged here and not rethrown, so the caller cannot tell a
                    // failed export from a finished one.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
                }
            }
        }

        private partial class ListWorkflowComparer
        {
            /// <summary>
            /// Unlike the other exports, this one has no try/catch, so database, Excel and
            /// dictionary errors propagate to the caller.
            /// </summary>
            public async Task CompareListWorkflowAssociationExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
            {
                if (!cts.IsCancellationRequested)
                {
                    // The container case builds a statistics summary workbook and a separate data
                    // sheet; otherwise the rows are turned into one transposed summary page.
                    if (this.exporter.IsContainer)
                    {
                        // AsNoTracking loads read-only entities; the filter runs in the database,
                        // and after AsEnumerable the projection runs in memory per row, so the
                        // status conversion is an ordinary .NET call.
                        IEnumerable<WorkflowAssociationViewModel> wful = (from s in this.exporter.dbContext.WorkflowAssociations.AsNoTracking()
                                                                          where s.List.JobId == this.exporter.jobId && s.List.uniqueId == this.exporter.parentUniqueId
                                                                          select s).AsEnumerable().Select((Models.DataModels.WorkflowAssociation @t) => new WorkflowAssociationViewModel
                                                                          {
                                                                              title = @t.title,
                                                                              url = @t.url,
                                                                              baseTemplate = @t.baseTemplate,
                                                                              status = DockitSPMgrBase.API.ListInfo.GetSparseDataValue(@t.status),
                                                                          });
                        // These writes go to the exporter's statistics dictionary, not the
                        // parameter of the same name. Dictionary.Add throws if either key is
                        // already present, so a second call on the same exporter fails here.
                        this.exporter.statisticsdictionary.Add("Statistics", 0);
                        // FirstOrDefault on the node dictionary returns a default pair when no
                        // ListWorkflowAssociation entry exists, so the key added is then that
                        // value type's default. wful.Count() runs the deferred query once just to
                        // count rows.
                        this.exporter.statisticsdictionary.Add((from @t in this.exporter.sptreeNodedictionary
                                                           where @t.Key == SPTreeNodeType.ListWorkflowAssociation
                                                           select @t).FirstOrDefault().Value, wful.Count());
                        // The summary sheet is given the caller's statistics and summary
                        // dictionaries, with a null second argument; its progress delegate
                        // forwards messages to the indicator.
                        this.exporter.CreateExcelDocument<WorkflowAssociationViewModel>("Summary", null, statisticsdictionary, summarydictionary, this.exporter.indicator != null ? (Action<string>)delegate(string @m)
                        {
                            this.exporter.indicator.Action(@m);
                        } : null, cts);
                        // As with the delegate passed above, progress is reported only when an
                        // indicator is present.
                        if (this.exporter.indicator != null)
                        {
                            this.exporter.indicator.Action("Summary Page Added");
                            this.exporter.indicator.OverallProgressValue(10);
                        }
                        // wful is still a deferred query, so enumerating it here runs the database
                        // query and projection again; the sheet is written with 2 as its third
                        // argument.
                        this.exporter.UpdateExcelDifferentSheet("List Workflow Association", wful, 2, cts, this.exporter.indicator != null ? (Action<string>)delegate(string @m)
                        {
                            this.exporter.indicator.Action(@m);
                        } : null);
                        if (this.exporter.indicator != null)
                        {
                            // Progress jumps from 10 straight to 100 once the data sheet is
                            // written.
                            this.exporter.indicator.OverallProgressValue(100);
                            this.exporter.indicator.Action("List User Customer Action Added");
                            this.exporter.indicator.Action("Export Completed");
                        }
                    }
                    else
                    {
                        IEnumerable<WorkflowAssociationViewModel> wful = (from s in this.exporter.dbContext.WorkflowAssociations.AsNoTracking()
                                                                          where s.List.JobId == this.exporter.jobId && s.List.uniqueId == this.exporter.parentUniqueId
                                                                          select s).AsEnumerable().Select((Models.DataModels.WorkflowAssociation @t) => new WorkflowAssociationViewModel
                                                                          {
                                                                              title = @t.title,
                                                                              url = @t.url,
                                                                              baseTemplate = @t.baseTemplate,
                                                                              status = DockitSPMgrBase.API.ListInfo.GetSparseDataValue(@t.status),
                                                                          });
                        // ToList materializes the rows once, so the transposed table comes from a
                        // single run of the query.
                        DataTable dataTable = this.exporter.GenerateTransposedTable(wful.ToList<WorkflowAssociationViewModel>(), null);
                        // The reader walks the in-memory transposed table, and the summary page is
                        // built from it.
                        DataTableReader vsjxh = dataTable.CreateDataReader();
                        await this.exporter.CreateSummaryPage("List Workflow Association", vsjxh, null, summarydictionary, cts, this.exporter.indicator != null ? (Action<string>)delegate(string @m)
                        {
                            this.exporter.indicator.Action(@m);
                        } : null);
                        if (this.exporter.indicator != null)
                        {
                            this.exporter.indicator.Action("List Workflow Association Added");
                            // This branch reports only the final 100 after the summary page, with
                            // no intermediate steps.
                            this.exporter.indicator.OverallProgressValue(100);
                        }
                    }
                }
            }

            /// <summary>
            /// Cancellation is checked once before the export. The indicator is never touched here,
            /// so any progress reporting is left to the export method.
            /// </summary>
            public async Task CompareListWorkflowExport(CancellationToken cts)
            {
                try
                {
                    using (var spcontext = new SharePointContext(this.exporter.connectionString))
                    {
                        if (!cts.IsCancellationRequested)
                        {
                            int parentUniqueId = 2;

                            await this.exporter.ExportListWorkflows(cts, parentUniqueId);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // As with the other comparers, any exception is logged and not rethrown to the
                    // caller.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
                }
            }
        }
    }
}
