/*
 * Writes query results from a data reader into an .xlsx workbook at the exporter's file path. The
 * layout depends on the export type, the scope, and whether the selected node has children. Export
 * is the entry point. Compare exports go to CreateCompareExcel, nodes with children go to
 * CreateExcel, and leaf nodes are streamed into a single styled sheet by CreateWorkSheet. For a
 * leaf with scope None, that sheet is written first. Its content databases are then read from the
 * database and passed to UpdateExcel. Any other export type or scope falls through without writing
 * anything.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.IO;
using Pelvera.SPInsight;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Spreadsheet;

namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// Class to export data to excel
    /// </summary>
    public partial class XlsxFileExporter : IDisposable
    {
        /// <summary>
        /// Method to export the content to excel
        /// </summary>
        /// <param name="workSheetName">worksheet name</param>
        /// <param name="dataReader">reads the data</param>
        public async Task Export(string workSheetName, DataTableReader dataReader,
            CancellationToken token, Action<string> progress)
        {
            // The context is queried only in the scope None leaf branch; the other paths create it
            // without using it.
            var context = new SharePointContext(this.connectionString);
            switch (this.exportType)
            {
                case ExportType.LiveCompareViewer:
                    await this.CreateCompareExcel(workSheetName, dataReader, token);
                    break;
                case ExportType.snapshotViewer:

                    switch (this.scope)
                    {
                        case ScopeType.SiteCollection:
                        case ScopeType.Site:
                        case ScopeType.List:
                        case ScopeType.Folder:
                        case ScopeType.Item:
                            // A node with children goes to CreateExcel with the job id and scope.
                            // A leaf writes just the rows it was given into one sheet named by the
                            // caller.
                            if (this.nodeHasChildren)
                                await this.CreateExcel(dataReader, this.jobId, this.scope, token, progress);
                            else
                                await this.CreateWorkSheet(workSheetName, dataReader, token);
                            break;
                        case ScopeType.None:
                            if (this.nodeHasChildren)
                            {
                                await this.CreateExcel(dataReader, this.jobId, this.scope, token, progress);
                            }
                            else
                            {
                                // The sheet name is fixed here and a fresh token is passed, so
                                // this write does not observe the caller's token.
                                await this.CreateWorkSheet("Web Application", dataReader, new CancellationToken());

                                // The Where is composed into the Entity Framework query.
                                // AsEnumerable makes the projection into ContentDBViewModel run in
                                // memory, on the rows returned for this uniqueId.
                                var dbs = context.ContentDatabases.Where(s => s.uniqueId == this.uniqueId).AsEnumerable()
                                            .Select(s => new ContentDBViewModel
                                            {
                                                Active = s.Active,
                                                AssignmentFirstAttemptCollectionTime = s.AssignmentFirstAttemptCollectionTime,
                                                AssignmentLastAttemptCollectionTime = s.AssignmentLastAttemptCollectionTime,
                                                AssignmentLastSuccessfulCollectionTime = s.AssignmentLastSuccessfulCollectionTime,
                                                AssignmentUrl = s.AssignmentUrl,
                                                ConnectionId = s.ConnectionId,
                                                Description = s.Description,
                                                Id = s.Id,
                                                jobId = s.jobId,
                                                Name = s.Name,
                                                Parent_Id = s.Parent_Id,
                                                Path = s.Path,
                                                status = s.status,
                                                uniqueId = s.uniqueId
                                            }).ToList();

                                // The view models become a DataTable so they reach the Excel
                                // writer through the same DataTableReader type as the main export.
                                var dataTable = ToDataTable<ContentDBViewModel>(dbs);

                                var dbreader = dataTable.CreateDataReader();
                                // Adds the content database rows under the name "Content
                                // DataBases". This call runs after CreateWorkSheet has saved and
                                // closed the file.
                                await this.UpdateExcel("Content DataBases", dbreader, 2, new CancellationToken());
                            }
                            break;
                    }

                    break;
            }
        }

        /// <summary>
        /// Builds a new workbook with one sheet and a stylesheet, then streams the reader's rows
        /// into it with OpenXmlWriter. A header of column names goes on row 4 and records start on
        /// row 5. The reader is read to its end and closed here, so the caller cannot reuse it.
        /// </summary>
        private async Task CreateWorkSheet(string worksheetName, DataTableReader dataReader, CancellationToken token,
           Action<string> progress = null)
        {
            // Create a spreadsheet document by supplying the filepath.
            // By default, AutoSave = true, Editable = true, and Type = xlsx.
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Create(this.excelFileName,
                SpreadsheetDocumentType.Workbook))
            {
                try
                {
                    // Add a WorkbookPart to the document.
                    WorkbookPart workbookpart = spreadsheetDocument.AddWorkbookPart();
                    workbookpart.Workbook = new Workbook();

                    // Add a WorksheetPart to the WorkbookPart.
                    WorksheetPart worksheetPart = workbookpart.AddNewPart<WorksheetPart>();

                    // Add Sheets to the Workbook.
                    Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.
                        AppendChild<Sheets>(new Sheets());

                    // Append a new worksheet and associate it with the workbook.
                    Sheet sheet = new Sheet()
                    {
                        Id = spreadsheetDocument.WorkbookPart.
                            GetIdOfPart(worksheetPart),
                        SheetId = 1,
                        Name = worksheetName
                    };
                    // SheetId 1 and the relationship id from GetIdOfPart tie this single sheet
                    // entry to the worksheet part added above.
                    sheets.Append(sheet);

                    // Add Part for Styles
                    WorkbookStylesPart wbsp = spreadsheetDocument.WorkbookPart.AddNewPart<WorkbookStylesPart>();
                    // The style indices passed to the Write*Cell helpers below (1 for the header,
                    // 0 for data) refer to entries in this stylesheet.
                    wbsp.Stylesheet = this.CreateStylesheet();
                    wbsp.Stylesheet.Save();

                    // OpenXmlWriter emits the sheet XML element by element, so rows are written as
                    // they are read rather than held as a DOM in memory.
                    OpenXmlWriter oxw = OpenXmlWriter.Create(worksheetPart);
                    oxw.WriteStartElement(new Worksheet());
                    oxw.WriteStartElement(new SheetData());
                    string cellValue = "";
                    int columncount = dataReader.FieldCount;
                    bool[] coIsNumeric = new bool[columncount];
                    string[] cocolindices = new string[columncount]; // test numeric columns - right aligment
                    for (int i = 0; i < columncount; i++)
                    {
                        // Column letters are computed once per column and joined with the row
                        // number to form cell references; for example, letter "B" and row 7 give
                        // "B7".
                        cocolindices[i] = GetColumnLetter(i); // get the columIndex
                    }
                    // Rows 1 to 3 stay empty. If the reader has no records, the loop never runs
                    // and the sheet has no header either.
                    uint rowIndex = 4;
                    while (await dataReader.ReadAsync())
                    {

                        // The header is written inside the first read, so field names and type
                        // names are available. The record just read is not skipped: rowIndex moves
                        // to 5, and the data block below then writes that same record.
                        if (rowIndex == 4)
                        {
                            oxw.WriteStartElement(new Row { RowIndex = rowIndex });
                            for (int fieldIndex = 0; fieldIndex <= dataReader.FieldCount - 1; fieldIndex++)
                            {
                                // Numeric columns are detected by a case-insensitive substring match
                                // on the reader's data type name.
                                string colName = dataReader.GetDataTypeName(fieldIndex).ToLowerInvariant();
                                WriteCell(cocolindices[fieldIndex] + rowIndex.ToString(), dataReader.GetName(fieldIndex), ref oxw, 1);
                                // A column counts as numeric when its lowercased type name
                                // contains "decimal", "int" or "double". For example, "Int32"
                                // becomes "int32" and matches, while "string" and "datetime" do
                                // not.
                                coIsNumeric[fieldIndex] = colName.Contains("decimal") ||
                                    colName.Contains("int") || colName.Contains("double");
                            }
                            rowIndex++;
                            oxw.WriteEndElement();

                        }
                        double tmpdouble = 0;
                        long templong = 0;
                        DateTime tmpdatetime = Convert.ToDateTime("01/01/0001 00:00:00");

                        bool tmpbool = false;
                        if (rowIndex >= 5)
                        {
                            oxw.WriteStartElement(new Row { RowIndex = rowIndex });
                            for (var i = 0; i < columncount; i++)
                            {
                                // Check for the data type, if it is numeric then right align the value            

                                cellValue = dataReader.GetValue(i).ToString();
                                // Values come through ToString, so a database null becomes an
                                // empty string. In a numeric column that fails every parse below
                                // and no cell is written; text columns get an empty cell.
                                if (coIsNumeric[i])
                                {
                                    tmpdouble = 0.0;
                                    if (double.TryParse(cellValue, out tmpdouble) || long.TryParse(cellValue, out templong))
                                    {
                                        // double.TryParse uses the current culture, and the result
                                        // is rewritten with the invariant culture. Under a
                                        // comma-decimal culture, "12,5" therefore becomes "12.5",
                                        // the form the sheet XML stores.
                                        cellValue = tmpdouble.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                        WriteNumericCell(cocolindices[i] + rowIndex.ToString(), cellValue, ref oxw, 0); // right aligment
                                    }
                                    else if (DateTime.TryParse(cellValue, out tmpdatetime))
                                    {
                                        cellValue = tmpdatetime.ToString();
                                        // The date and boolean branches are reached only for
                                        // numeric-flagged columns whose text did not parse as a
                                        // number. A value matching none of the three is left out
                                        // of the row.
                                        WriteDateTimeCell(cocolindices[i] + rowIndex.ToString(), cellValue, ref oxw, 0);
                                    }
                                    else if (bool.TryParse(cellValue, out tmpbool))
                                    {
                                        cellValue = tmpbool.ToString();
                                        WriteBoolCell(cocolindices[i] + rowIndex.ToString(), cellValue, ref oxw, 0);
                                    }
                                }
                                else // left aligment
                                {
                                    // Every non-numeric column is written as text with style 0,
                                    // whatever its underlying type.
                                    WriteCell(cocolindices[i] + rowIndex.ToString(), cellValue, ref oxw, 0);
                                }
                            }
                            rowIndex++;
                            oxw.WriteEndElement();
                        }
                    }
                    // Closes the SheetData element opened before the loop. The writer is then
                    // closed, the reader closed, and the workbook saved before the document is
                    // closed.
                    oxw.WriteEndElement();
                    oxw.Close();
                    dataReader.Close();

                    spreadsheetDocument.WorkbookPart.Workbook.Save();
                    spreadsheetDocument.Close();
                }
                catch (Exception)
                {
                    throw;
                }
            }
        }
    }
}
