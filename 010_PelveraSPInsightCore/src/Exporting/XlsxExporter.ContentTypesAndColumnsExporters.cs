/*
 * Exports the SharePoint list content types and list columns stored for a job into an Excel
 * workbook, using the enclosing XlsxExporter's database context, ids, dictionaries and workbook
 * helpers. Each method filters rows by the exporter's jobId and parentUniqueId, and by uniqueId
 * when a single item is exported. It maps the rows to view models and passes them on. A container
 * node gets a Summary sheet built from the statistics and summary dictionaries, then a detail
 * sheet, with progress reported through the optional indicator. A single item is transposed into a
 * table and written as a summary page. The compare methods run inside a SharePointContext and log
 * exceptions instead of rethrowing.
 */
using System;
using System.Threading;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.IO.Packaging;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Packaging;
using System.Linq.Expressions;
using System.Collections;
using System.Threading.Tasks;
using static Pelvera.SPInsight.Utilities.VIConstants;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.Windows.Application.Logging;
namespace Pelvera.SPInsight.Core.Exporting
{
   #region XlsxExporter
   /// <summary>
   ///  XlsxExporter
   /// </summary>
   public partial class XlsxExporter : IDisposable
   {
      #region ContentTypesExport
      /// <summary>
      /// List Content Types Excel Export
      /// </summary>
      private partial class ContentTypesExporter
      {
         #region ListContentTypesExport
         /// <summary>
         /// Cancellation is checked only once, before any work; after that the token is only handed
         /// to the workbook helpers. The container check here reads exporter.IsContainer, while the
         /// columns exporter reads exporter.sptreeNode.IsContainer.
         /// </summary>
         public async Task ListContentTypesExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
         {
            if(cts.IsCancellationRequested)
            {
               return;
            }
            if(exporter.IsContainer)
            {
               // files stays a deferred query, so Count() below runs it against the database, and
               // each later enumeration of files runs it again.
               IEnumerable<ContentTypeViewModel> files = exporter.dbContext.ListContentTypes.AsNoTracking()
               .Where(s => s.List.JobId == exporter.jobId && s.List.uniqueId == exporter.parentUniqueId)
               .AsEnumerable()
               .Select(file => new ContentTypeViewModel(file));

               // Dictionary.Add throws ArgumentException on a duplicate key, so
               // exporter.statisticsdictionary must not already hold "Statistics" or the
               // ListContentType label; a second run on the same exporter would throw.
               exporter.statisticsdictionary.Add("Statistics", 0);
               // The key is the label that sptreeNodedictionary holds for the ListContentType node
               // type, and the value is the number of rows the query returns. That dictionary must
               // contain an entry for this node type for the Add to succeed.
               exporter.statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListContentType).FirstOrDefault().Value, files.Count());
               // A lambda has no type of its own, so the null branch is cast to Action<string> to
               // give the conditional operator one type. When no indicator is present, the helper
               // receives a null callback.
               exporter.CreateExcelDocument<ContentTypeViewModel>("Summary", null, statisticsdictionary, summarydictionary,
               exporter.indicator != null ? x => exporter.indicator.Message(x) : (Action<string>)null, cts);
               exporter.indicator?.Action("Summary Page Added");
               // Progress jumps from 10 after the Summary sheet to 100 after the detail sheet,
               // with no steps in between.
               exporter.indicator?.OverallProgressValue(10);
               exporter.UpdateExcelDifferentSheet<ContentTypeViewModel>("List Content Types", files, 2, cts, exporter.indicator != null ? x => exporter.indicator.Message(x) : (Action<string>)null);
               exporter.indicator?.OverallProgressValue(100);
               exporter.indicator?.Action("List Content Types Added");
               exporter.indicator?.Action("Export Completed");
            }
            else
            {
               // The uniqueId filter narrows the query to the selected content type of the parent
               // list. ToList below materializes it once for the transpose.
               IEnumerable<ContentTypeViewModel> ListContentTypes = exporter.dbContext.ListContentTypes.AsNoTracking()
               .Where(s => s.List.JobId == exporter.jobId && s.List.uniqueId == exporter.parentUniqueId && s.uniqueId == exporter.uniqueId)
                .AsEnumerable()
               .Select(listcontenttype => new ContentTypeViewModel(listcontenttype));

               // The rows become a transposed DataTable and are read through a DataTableReader
               // into the awaited summary page. Unlike the container path, no separate Summary
               // sheet or statistics entries are made here.
               DataTable transposedListContentTypes = exporter.GenerateTransposedTable<ContentTypeViewModel>(ListContentTypes.ToList());
               DataTableReader transposedListContentTypesReader = transposedListContentTypes.CreateDataReader();
               await exporter.CreateSummaryPage("List Content Types", transposedListContentTypesReader, null, summarydictionary, cts, exporter.indicator != null ? x => exporter.indicator.Message(x) : (Action<string>)null);
               exporter.indicator?.Action("List Content Types Added");
               exporter.indicator?.OverallProgressValue(100);
            }
         }
         #endregion

         #region CompareListContentTypeExport
         public async Task CompareListContentTypeExport(CancellationToken cts)
         {
            try
            {
               // The context is created from the connection string before the cancellation check,
               // and it is disposed when the using block ends, including on early return.
               using(SharePointContext sharePointContext = new SharePointContext(exporter.connectionString))
               {
                  if(cts.IsCancellationRequested)
                  {
                     return;
                  }
                  int partOfTotalCount = 2;
                  // The export itself is delegated to the exporter, with partOfTotalCount passed
                  // along with the token.
                  await exporter.ExportListContentType(cts, partOfTotalCount);
               }
            }
            catch(Exception exception)
            {
               // The exception is logged and swallowed, so the returned task completes normally
               // and the caller cannot tell failure from success.
               ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListContentTypeExport()", exception);
            }
         }
         #endregion
      }
      #endregion

      #region ColumnsExport
      /// <summary>
      /// Columns Excel Export
      /// </summary>
      private class ColumnsExporter
      {
         #region Variable(S)
         /// <summary>
         /// Back-reference through which every query, id, dictionary, helper and the indicator are
         /// reached; it is set once in the constructor.
         /// </summary>
         private XlsxExporter exporter;
         #endregion

         #region Constructor(s)
         /// <summary>
         /// The argument is stored without a null check, so a null exporter fails on the first
         /// member access.
         /// </summary>
         public ColumnsExporter(XlsxExporter exporter)
         {
            this.exporter = exporter;
         }
         #endregion
         #region ListColumnsExport
         /// <summary>
         /// Three cases: container with no parent gives columns of root lists; container under a
         /// parent list gives that list's filtered columns; otherwise a single column. Unlike the
         /// content-type export, statistics are added to the dictionary passed in.
         /// </summary>
         public async Task ListColumnsExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
         {
            if(exporter.sptreeNode.IsContainer)
            {
               // A null parentUniqueId means there is no parent list, so rows come from every list
               // of the job with IsRoot equal to 1.
               if(exporter.parentUniqueId == null)
               {
                  List<FieldViewModel> listColumns = exporter.dbContext.ListColumns.AsNoTracking()
                  .Where(s => s.List.JobId == exporter.jobId && s.List.IsRoot == 1)
                  .AsEnumerable()
                  .Select(listColumn => new FieldViewModel(listColumn)).ToList();
                  statisticsdictionary.Add("Statistics", 0);
                  // The statistic value comes from SummaryPageCount over the loaded list rather
                  // than from a plain Count().
                  statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListColumn).FirstOrDefault().Value, exporter.SummaryPageCount(listColumns.AsEnumerable()));

                  exporter.CreateExcelDocument<FieldViewModel>("Summary", null, statisticsdictionary, summarydictionary, exporter.indicator != null ? x => exporter.indicator.Message(x) : (Action<string>)null, cts);
                  exporter.indicator?.Action("Summary Page Added");
                  exporter.indicator?.OverallProgressValue(10);
                  // This root case passes exporter.NotPartOfTotalCount, whereas the parent-list
                  // case below passes 2.
                  exporter.UpdateExcelDifferentSheet<FieldViewModel>("List Columns", listColumns, exporter.NotPartOfTotalCount, cts, exporter.indicator != null ? x => exporter.indicator.Message(x) : (Action<string>)null);
                  exporter.indicator?.OverallProgressValue(100);
                  exporter.indicator?.Action("List Columns Added");
                  exporter.indicator?.Action("Export Completed");
               }
               else
               {
                  // A column is kept when its Field.Sealed is null. Otherwise it is kept only when
                  // no row matches this rule: its uniqueId equals the SourceID of the first
                  // same-job, same-list column with this FieldId, and it has Sealed set and Hidden
                  // equal to 1. For example, a sealed column with FieldId F whose first match
                  // carries SourceID S is dropped only if row S is sealed and hidden.
                  List<FieldViewModel> listColumns = exporter.dbContext.ListColumns.AsNoTracking()
                  .Where(s => s.List.JobId == exporter.jobId && s.List.uniqueId == exporter.parentUniqueId &&
                  (s.Field.Sealed == null || !(from pred in exporter.dbContext.ListColumns.AsNoTracking()
                                               where pred.uniqueId == exporter.dbContext.ListColumns.AsNoTracking().Where(l => l.List.uniqueId == exporter.parentUniqueId && l.List.JobId == exporter.jobId && l.FieldId == s.FieldId).FirstOrDefault().SourceID
                                               && pred.Sealed != null && pred.Hidden == 1
                                               select pred).Any()))
                  .AsEnumerable()
                  .Select(listColumn => new FieldViewModel(listColumn)).ToList();
                  statisticsdictionary.Add("Statistics", 0);
                  statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListColumn).FirstOrDefault().Value, exporter.SummaryPageCount(listColumns.AsEnumerable()));
                  exporter.CreateExcelDocument<FieldViewModel>("Summary", null, statisticsdictionary, summarydictionary, exporter.indicator != null ? x => exporter.indicator.Message(x) : (Action<string>)null, cts);
                  exporter.indicator?.Action("Summary Page Added");
                  exporter.indicator?.OverallProgressValue(10);
                  exporter.UpdateExcelDifferentSheet<FieldViewModel>("List Columns", listColumns, 2, cts, exporter.indicator != null ? x => exporter.indicator.Message(x) : (Action<string>)null);
                  exporter.indicator?.OverallProgressValue(100);
                  exporter.indicator?.Action("List Columns Added");
                  exporter.indicator?.Action("Export Completed");
               }
            }
            else
            {
               // Narrows the query to the selected column under the parent list; it is
               // materialized by ToList during the transpose.
               IEnumerable<FieldViewModel> ListColumns = exporter.dbContext.ListColumns.AsNoTracking()
               .Where(s => s.List.JobId == exporter.jobId && s.List.uniqueId == exporter.parentUniqueId && s.uniqueId == exporter.uniqueId)
               .AsEnumerable()
                .Select(listColumn => new FieldViewModel(listColumn));
               DataTable transposedListColumns = exporter.GenerateTransposedTable<FieldViewModel>(ListColumns.ToList());
               DataTableReader listColumnsReader = transposedListColumns.CreateDataReader();
               // The single-column page is titled "List Column", singular, unlike the "List
               // Columns" sheet used for containers.
               await exporter.CreateSummaryPage("List Column", listColumnsReader, null, summarydictionary, cts, exporter.indicator != null ? x => exporter.indicator.Message(x) : (Action<string>)null);
               exporter.indicator?.Action("List Column Added");
               exporter.indicator?.OverallProgressValue(100);
            }

         }

         #endregion

         #region CompareListColumnExport
         /// <summary>
         /// To compare List Columns SPTreeNode
         /// </summary>
         /// <param name="cts"></param>
         /// <returns></returns>
         public async Task CompareListColumnExport(CancellationToken cts)
         {
            try
            {
               // Queries here go through sharePointContext.ot instead of exporter.dbContext, with
               // the same filters as ListColumnsExport. No Summary sheet is created and no
               // cancellation check is made before querying.
               using(SharePointContext sharePointContext = new SharePointContext(exporter.connectionString))
               {
                  if(exporter.sptreeNode.IsContainer)
                  {
                     if(exporter.parentUniqueId == null)
                     {
                        List<FieldViewModel> listColumns = sharePointContext.ot.ListColumns.AsNoTracking()
                        .Where(s => s.List.JobId == exporter.jobId && s.List.IsRoot == 1)
                        .AsEnumerable()
                        .Select(listColumn => new FieldViewModel(listColumn)).ToList();
                        // These entries go into the exporter's own statisticsdictionary. If a key
                        // is already present, Add throws, and the catch below logs the error.
                        exporter.statisticsdictionary.Add("Statistics", 0);
                        exporter.statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListColumn).FirstOrDefault().Value, exporter.SummaryPageCount(listColumns.AsEnumerable()));
                        exporter.UpdateExcelDifferentSheet<FieldViewModel>("List Columns", listColumns, exporter.NotPartOfTotalCount, cts, exporter.indicator != null ? x => exporter.indicator.Message(x) : (Action<string>)null);
                     }
                     else
                     {
                        // Same sealed-and-hidden source filter as in ListColumnsExport, but every
                        // subquery runs against the ot set of this context.
                        List<FieldViewModel> listColumns = sharePointContext.ot.ListColumns.AsNoTracking()
                        .Where(s => s.List.JobId == exporter.jobId && s.List.uniqueId == exporter.parentUniqueId &&
                        (s.Field.Sealed == null || !(from pred in sharePointContext.ot.ListColumns.AsNoTracking()
                                                     where pred.uniqueId == sharePointContext.ot.ListColumns.AsNoTracking().Where(l => l.List.uniqueId == exporter.parentUniqueId && l.List.JobId == exporter.jobId && l.FieldId == s.FieldId).FirstOrDefault().SourceID
                                                          && pred.Sealed != null && pred.Hidden == 1
                                                     select pred).Any()))
                        .AsEnumerable()
                        .Select(listColumn => new FieldViewModel(listColumn)).ToList();
                        exporter.statisticsdictionary.Add("Statistics", 0);
                        exporter.statisticsdictionary.Add(exporter.sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListColumn).FirstOrDefault().Value, exporter.SummaryPageCount(listColumns.AsEnumerable()));
                        exporter.UpdateExcelDifferentSheet<FieldViewModel>("List Columns", listColumns, 2, cts, exporter.indicator != null ? x => exporter.indicator.Message(x) : (Action<string>)null);
                        // Of the two container branches, only this one reports "Export Completed".
                        exporter.indicator?.Action("Export Completed");
                     }
                  }
                  else
                  {
                     // Single-column case: the row is materialized, transposed and opened as a
                     // reader, and then completion is reported.
                     IEnumerable<FieldViewModel> ListColumns = sharePointContext.ot.ListColumns.AsNoTracking()
                     .Where(s => s.List.JobId == exporter.jobId && s.List.uniqueId == exporter.parentUniqueId && s.uniqueId == exporter.uniqueId)
                     .AsEnumerable()
                     .Select(listcolumns => new FieldViewModel(listcolumns));
                     DataTable transposedListColumns = exporter.GenerateTransposedTable<FieldViewModel>(ListColumns.ToList());
                     DataTableReader listColumnsReader = transposedListColumns.CreateDataReader();

                     exporter.indicator?.Action("Export Completed");
                  }
               }
            }
            catch(Exception ex)
            {
               // The using block is inside the try, so the context is already disposed when this
               // runs. The exception is logged and not rethrown.
               ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListColumnExport()", ex);
            }
         }

         #endregion
      }
      #endregion
   }
   #endregion


}
