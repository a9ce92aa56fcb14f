/*
 * Builds the list-comparison parts of an Excel workbook from data already gathered into the report
 * context. CompareListExport runs a fixed chain of per-topic export steps, passing a running
 * counter from one step to the next and reporting progress between them. ListContentTypesExport
 * loads the available list content types, runs the content-type comparison for the list content
 * types selected in the tree, copies each result into a DataTable and adds that table as a
 * worksheet. Progress text goes to the optional indicator, and report status is saved before and
 * after the comparison.
 */
using System;
using System.Collections.Generic;
using System.Linq;


using System.Data;
using System.Data.SqlClient;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using Pelvera.Windows.Application.Logging;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using System.Threading;
    using Pelvera.Windows.Application;
    using System.Windows.Forms;
    using System.Threading.Tasks;
    using Pelvera.SPInsight.Core.Models.ViewModels;


    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Runs ten export steps in a fixed order, from lists through list content metadata,
        /// raising overall progress from 20 to 100 as they finish; the token is handed to each
        /// step.
        /// </summary>
        public async Task CompareListExport(CancellationToken cts)
        {
            try
            {
                using (SharePointContext context = new SharePointContext(this.connectionString))
                {
                    // Cancellation is checked here only once, before any step starts; after that
                    // the steps receive the token.
                    if (cts.IsCancellationRequested) { return; }
                    // Starting value for the counter that is threaded through the steps: each step
                    // gets the current value, returns an updated one, and the result is
                    // incremented once before the next step. For example, if ExportList returns 5,
                    // ExportListContentType receives 6.
                    int count = 2;
                    if (indicator != null) { this.indicator.Action("Export Started"); }
                    count = await this.ExportList(cts, count);
                    // Emptied after every step except the last, so each following step starts with
                    // no references left over from the one before.
                    this.hyperlinkReferences.Clear();
                    if (this.indicator != null) { this.indicator.Action("Lists Added"); this.indicator.OverallProgressValue(20); }
                    count++;
                    count = await this.ExportListContentType(cts, count);
                    this.hyperlinkReferences.Clear();
                    if (this.indicator != null) { this.indicator.Action("List Content Types Added"); this.indicator.OverallProgressValue(30); }
                    count++;
                    count = await this.ExportListColumns(cts, count);
                    this.hyperlinkReferences.Clear();
                    if (this.indicator != null) { this.indicator.Action("List Columns Added"); this.indicator.OverallProgressValue(40); }
                    count++;
                    count = await this.ExportListEventRecievers(cts, count);
                    this.hyperlinkReferences.Clear();
                    if (this.indicator != null) { this.indicator.Action("List Event Recievers Added"); this.indicator.OverallProgressValue(50); }
                    count++;
                    count = await this.ExportListForms(cts, count);
                    this.hyperlinkReferences.Clear();
                    if (this.indicator != null) { this.indicator.Action("List Forms Added"); this.indicator.OverallProgressValue(60); }
                    count++;
                    count = await this.ExportListUserCustomActions(cts, count);
                    this.hyperlinkReferences.Clear();
                    if (this.indicator != null) { this.indicator.Action("List User Custom Actions Added"); this.indicator.OverallProgressValue(70); }
                    count++;
                    count = await this.ExportListViews(cts, count);
                    this.hyperlinkReferences.Clear();
                    if (this.indicator != null) { this.indicator.Action("List Views Added"); this.indicator.OverallProgressValue(80); }
                    count++;
                    count = await this.ExportListWorkflows(cts, count);
                    this.hyperlinkReferences.Clear();
                    if (this.indicator != null) { this.indicator.Action("List Workflows Added"); this.indicator.OverallProgressValue(85); }
                    count++;
                    count = await this.ExportListPermissions(cts, count);
                    this.hyperlinkReferences.Clear();
                    if (this.indicator != null) { this.indicator.Action("List Permissions Added"); this.indicator.OverallProgressValue(90); }
                    count++;
                    count = await this.ExportListContentMetadata(cts, count);
                    // The final step is not followed by clearing hyperlinkReferences.
                    if (this.indicator != null) { this.indicator.Action("List Content Metadatas Added"); this.indicator.OverallProgressValue(100); }
                    count++;
                }
            }
            catch (Exception ex)
            {
                // Any exception from a step is logged and not rethrown, so the remaining steps are
                // skipped and the returned task still completes normally.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareListExport()", ex);
            }
        }

        /// <summary>
        /// Builds one comparison worksheet for list content types; the earlier work fills a reader
        /// from the available content types, and the later work turns comparison results into rows.
        /// </summary>
        public async Task ListContentTypesExport(Dictionary<String, int?> statisticsdictionary, Dictionary<String, String> summarydictionary, CancellationToken cts)
        {
            // Keeps only entries whose status is "Available" and whose ListID is null, wraps each
            // in a view model and orders them by SelectionIndex.
            var contentTypes = this.reportContext.GetListContentTypes(
                                gh => gh.DefinitionStat.Status == "Available" &&
                                gh.DefinitionStat.ListID == null).
                                Select(listcontentType => new ContentTypeViewModel(listcontentType)).
                                OrderBy(k => k.SelectionIndex);
            // All 22 columns are typed as String, so GetDataReader receives every value as text.
            System.Data.DataTable dt = new System.Data.DataTable("listContentTypes");

            dt.Columns.Add("ID", typeof(String));
            dt.Columns.Add("Name", typeof(String));
            dt.Columns.Add("SPVersion", typeof(String));
            dt.Columns.Add("Source", typeof(String));
            dt.Columns.Add("DomainIdentifier", typeof(String));
            dt.Columns.Add("UserIdentifier", typeof(String));
            dt.Columns.Add("ExportStarted", typeof(String));
            dt.Columns.Add("ExportCompleted", typeof(String));
            dt.Columns.Add("LastModifiedTime", typeof(String));
            dt.Columns.Add("Status", typeof(String));
            dt.Columns.Add("HideHiddenItems", typeof(String));

            dt.Columns.Add("Description", typeof(String));
            dt.Columns.Add("Group", typeof(String));
            dt.Columns.Add("Hidden", typeof(String));
            dt.Columns.Add("MIMEType", typeof(String));
            dt.Columns.Add("NewDocumentControl", typeof(String));
            dt.Columns.Add("NewFormUrl", typeof(String));
            dt.Columns.Add("OverwriteExisting", typeof(String));
            dt.Columns.Add("PushChangesToLists", typeof(String));
            dt.Columns.Add("ReadOnly", typeof(String));
            dt.Columns.Add("Sealed", typeof(String));
            dt.Columns.Add("Scope", typeof(String));

            using (System.Data.DataTableReader dr = this.reportContext.SP.ActiveReportSettings.GetDataReader(null, dt, contentTypes, cts)) { }

            // A run cancelled before this point returns without changing the report status and
            // without adding a worksheet.
            if (cts.IsCancellationRequested) { return; }
            // The status is saved before the comparison starts. If the comparison throws, it
            // remains "Compare List Content Types" because nothing here resets it.
            this.reportContext.SP.ReportStat.Status = "Compare List Content Types";
            this.reportContext.SP.SubmitChanges();
            Action<String> onChanged = (statusText) => { if (this.indicator != null) { this.indicator.Message(statusText); } };
            // Only tree selections whose key is ListContentType are compared, using the configured
            // page size, and onChanged forwards progress text to the indicator.
            var compareListContentTypes = this.reportContext.SP.GetCompareListContentTypes(cts, false, ActiveSPTreeNode.SelectedNodes.Where(m => m.Key == SPTreeNodeType.ListContentType).Select(k => k.Value), true, Properties.Settings.Default.PageSize, onChanged);
            this.reportContext.SP.ReportStat.Status = "Ended";
            this.reportContext.SP.SubmitChanges();

            // The first seven columns are filled from each result, and the last three are
            // calculated by the DataTable itself.
            DataTable compareDataTable = new DataTable("CompareListContentTypes");
            Action<String> onChangedListCtTyCompareExp = (statusText) => { this.indicator.Message(statusText); };
            compareDataTable.Columns.Add("Source Site", typeof(String));
            compareDataTable.Columns.Add("Source List", typeof(String));
            compareDataTable.Columns.Add("Source Content Type", typeof(String));
            compareDataTable.Columns.Add("Destination Site", typeof(String));
            compareDataTable.Columns.Add("Destination List", typeof(String));
            compareDataTable.Columns.Add("Destination Content Type", typeof(String));
            compareDataTable.Columns.Add("Messages", typeof(String));
            // Expression column: the value is 'Yes' when Messages has at least one character and
            // 'No' otherwise. For example, a row with message text "Missing field" shows Yes, and
            // a row with an empty string shows No. The two columns that follow use the same
            // expression, so all three always match.
            compareDataTable.Columns.Add("Target List", typeof(String), " IIF(Len([Messages])>0,'Yes','No')");
            compareDataTable.Columns.Add("Synchronize List", typeof(String), " IIF(Len([Messages])>0,'Yes','No')");
            compareDataTable.Columns.Add("Migrate List", typeof(String), " IIF(Len([Messages])>0,'Yes','No')");
            
            // The comparison results are read once here, and one row is added per result.
            foreach (CompareListContentType compareCT in compareListContentTypes)
            {
                var row = compareDataTable.NewRow();
                row["Source Site"] = compareCT.SourceSite;
                row["Source List"] = compareCT.SourceList;
                row["Source Content Type"] = compareCT.SourceContentType;
                row["Destination Site"] = compareCT.DestinationSite;
                row["Destination List"] = compareCT.DestinationList;
                row["Destination Content Type"] = compareCT.DestinationContentType;
                row["Messages"] = compareCT.GetMessages(Environment.NewLine);
                compareDataTable.Rows.Add(row);
            }
            // The report context is disposed once every result has been copied into
            // compareDataTable. After this, the worksheet is built from the DataTable alone, and
            // the context cannot be used again by later calls. The sheet that follows is named
            // "listContentTypes (Compare)", and its callback shows the generate-worksheet status
            // message.
            this.reportContext.Dispose();
            Action<String> xlsxgeneartestage = (statusText) => { this.indicator.Message(statusText); };
            // The indicator is null-checked inside this callback and in onChanged. The other lambdas
            // above call it without a check, so they throw if the indicator is null and a message is
            // sent.
            document.AddDataTable(cts, compareDataTable, string.Format("{0} ({1})", "listContentTypes", "Compare"), () => { if (this.indicator != null) { this.indicator.StatusMessage(Resources.LabelStrings.GenerateWorkSheetMessageList); } }, true, null);
        }
    }
}
