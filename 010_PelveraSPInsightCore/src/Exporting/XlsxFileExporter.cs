/*
 * Builds .xlsx workbooks with the Open XML SDK from ADO.NET readers and SQL queries, and can
 * reopen a workbook to write more sheets or insert a logo. Settings are copied into public fields,
 * and every workbook method shares them: above all excelFileName, the path that the create methods
 * write and the update methods reopen, and connectionString, which the query-backed methods use.
 * exportExcel picks a create method by exportType. CreateExcel writes and closes a first "VSPM"
 * sheet, then hands SQL text to UpdateWorksheet, which runs it and writes the reader's schema rows
 * into a named sheet of the same file. Each writer loop emits one sheet row per schema row and
 * turns marker values ("ColumnSize", "ColumnColor", "ReportLogo") into width, fill or image side
 * effects instead of cells.
 */
namespace Pelvera.SPInsight.Core.Exporting
{
    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Data;
    using System.Diagnostics.CodeAnalysis;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.IO;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Web.Configuration;
    using System.Windows.Forms;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.SPInsight.Core.Models.ViewModels;
    using Pelvera.Windows.Application.Logging;

    public partial class XlsxFileExporter : IDisposable
    {
        public string spreadsheetType;
        /// <summary>
        /// SQL Server connection string. UpdateWorksheet and UpdateExcelDifferentSheet open it
        /// directly, and CreateScheduleReport passes it to SharePointContext.
        /// </summary>
        public string connectionString;
        /// <summary>
        /// Path of the workbook. The create methods write a new package here, and the update, read
        /// and logo methods reopen the same path, so it must be set before any of them run.
        /// </summary>
        public string excelFileName;
        /// <summary>
        /// Selects the Jobs row in CreateScheduleReport and is spliced into every JCompareExport
        /// query in CreateExcel. It stays 0 when the settings carry 0.
        /// </summary>
        public int jobId;
        /// <summary>
        /// Stays Guid.Empty unless the settings supply an identifier string.
        /// </summary>
        public Guid uniqueGuid;
        public string headerColor;
        public string rowColor;
        /// <summary>
        /// Chooses the branch in exportExcel. It also decides whether CreateExcel adds the second
        /// sheet, which cell-value position it reads and which follow-up queries it runs.
        /// </summary>
        public ExportType exportType;
        /// <summary>
        /// Copied from the settings without a check, so it is 0 when the settings leave it at its
        /// default.
        /// </summary>
        public int scope;
        public bool nodeHasChildren;
        /// <summary>
        /// Copied as given, so it can be null.
        /// </summary>
        public int? uniqueId;

        /// <summary>
        /// Copies settings into fields. Null strings and a zero jobId are skipped, so those fields
        /// keep their defaults (null or 0). exportType, scope, uniqueId and nodeHasChildren are
        /// always copied.
        /// </summary>
        public XlsxFileExporter(XlsxExportSettings _exportSettings)
        {
            if (_exportSettings.spreadsheetType != null)
            {
                spreadsheetType = _exportSettings.spreadsheetType;
            }

            if (_exportSettings.connectionString != null)
            {
                connectionString = _exportSettings.connectionString;
            }

            if (_exportSettings.excelFileName != null)
            {
                excelFileName = _exportSettings.excelFileName;
            }

            if (_exportSettings.jobId != 0)
            {
                jobId = _exportSettings.jobId;
            }

            exportType = _exportSettings.exportType;

            scope = _exportSettings.scope;
            uniqueId = _exportSettings.uniqueId;
            if (_exportSettings.uniqueIdentifier != null)
            {
                // new Guid(string) throws FormatException when the text is not a GUID, so a
                // malformed identifier makes construction fail.
                uniqueGuid = new Guid(_exportSettings.uniqueIdentifier);
            }

            if (_exportSettings.headerColor != null)
            {
                headerColor = _exportSettings.headerColor;
            }

            if (_exportSettings.RowColor != null)
            {
                rowColor = _exportSettings.RowColor;
            }

            nodeHasChildren = _exportSettings.nodeHasChildren;
        }

        /// <summary>
        /// Leaves every field at its default. Before using the workbook methods, callers must
        /// assign excelFileName themselves, and connectionString too for the query-backed ones.
        /// </summary>
        public XlsxFileExporter()
        {
        }

        /// <summary>
        /// Dispatches on exportType. Any value not named in these branches matches none of them,
        /// and the task completes without writing a file. The returned task finishes only after the
        /// chosen create method, and any queries it chains, have finished.
        /// </summary>
        public async Task exportExcel(string workSheetName, DataTableReader dataReader, CancellationToken token, Action<string> progress)
        {
            if (exportType == ExportType.InventoryExport || exportType == ExportType.InventoryATExport)
            {
                // InventoryExport and InventoryATExport both produce a single sheet named by
                // workSheetName, or "Sheet1" when that is null.
                await CreateExcelDocument(workSheetName, dataReader, token, progress);
            }
            else if (exportType == ExportType.ScopeExport || exportType == ExportType.JCompareExport)
            {
                // CreateExcel gets the configured scope as its tree-node argument, and the scope
                // query uses that value as its InventoryScopeId filter.
                await CreateExcel(dataReader, jobId, scope, token, progress);
            }
            else if (exportType == ExportType.ScheduleReport)
            {
                // The schedule report gets neither the token nor the progress callback. The Jobs
                // row matching jobId supplies its sheet name.
                await this.CreateScheduleReport(dataReader, scope, jobId);
            }
        }

        /// <summary>
        /// Turns a list into a table whose rows are the properties of T and whose columns are the
        /// items. Without titlecolumn the layout is Property/Value. With titlecolumn, one column is
        /// headed by that property's name and one more column is added per item. Any exception is
        /// logged, and the partly built table is returned.
        /// </summary>
        private DataTable GenerateTransposedTable<T>(List<T> inputTable, [Optional] string titlecolumn)
        {
            // ConvertToDataTable swallows its own errors, so outputTable can be partial. An empty
            // list gives columns but no rows, and then each result row carries only the property
            // name.
            DataTable outputTable = this.ConvertToDataTable<T>(inputTable);
            ////Make a new Datatable to store the result.
            DataTable result = new DataTable();

            try
            {
                string columnName = string.Empty;
                if (!string.IsNullOrEmpty(titlecolumn))
                {
                    // DataColumnCollection's string indexer returns null for an unknown name, so a
                    // titlecolumn that is not a property's display name throws here. The catch
                    // then returns the still-empty result.
                    result.Columns.Add(outputTable.Columns[titlecolumn].ColumnName.ToString());
                    int i = 1;
                    foreach (DataRow row in outputTable.Rows)
                    {
                        // The "(n)" suffix is added only when there are several items. For
                        // example, two items titled "Farm" and "Farm" give columns "Farm(1)" and
                        // "Farm(2)", while a single item titled "Farm" gives just "Farm".
                        if (outputTable.Rows.Count > 1)
                        {
                            columnName = string.Format("{0}({1})", row[titlecolumn].ToString(), i);
                            i++;
                        }
                        else
                        {
                            columnName = row[titlecolumn].ToString();
                        }

                        // DataColumnCollection rejects a name it already holds, including the
                        // header of the first column. A clash therefore ends in the catch with the
                        // columns added so far.
                        result.Columns.Add(columnName);
                    }
                }
                else
                {
                    // This fixed two-column layout holds one item. A second item would write to
                    // column index 2, which does not exist, and end in the catch.
                    result.Columns.Add("Property");
                    result.Columns.Add("Value");
                }

                // Transposes the table. For items x and y with properties A and B, the rows become
                // [A, x.A, y.A] and [B, x.B, y.B]. The titlecolumn property also appears as a row
                // of its own.
                for (int i = 0; i <= outputTable.Columns.Count - 1; i++)
                {
                    DataRow newRow = result.NewRow();
                    newRow[0] = outputTable.Columns[i].ColumnName.ToString();
                    for (int j = 0; j <= outputTable.Rows.Count - 1; j++)
                    {
                        string value = outputTable.Rows[j][i].ToString();
                        // Item j lands in column j + 1 because column 0 holds the property name.
                        // Values are stored as strings, so typed columns from ConvertToDataTable
                        // become text here.
                        newRow[j + 1] = value;
                    }

                    result.Rows.Add(newRow);
                }
            }
            catch (Exception ex)
            {
                // Logs under the form and method names given here, then falls through to return
                // the table built so far.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryViewerForm", "GenerateTransposedTable", ex);
            }

            return result;
        }

        /// <summary>
        /// Makes one column per property of T, named by DisplayName (the DisplayNameAttribute text,
        /// otherwise the property name) and typed by the property's type, or its underlying type
        /// when that type is nullable. A null list throws in the loop; the catch logs it and
        /// returns what was built so far.
        /// </summary>
        public DataTable ConvertToDataTable<T>(List<T> data)
        {
            DataTable dataTable = new DataTable();

            try
            {
                // The same PropertyDescriptorCollection order is used to create the columns and to
                // read each item's values, which keeps a value's position matched to its column.
                PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(T));
                for (int i = 0; i < properties.Count; i++)
                {
                    PropertyDescriptor property = properties[i];
                    dataTable.Columns.Add(property.DisplayName, Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType);
                }

                // One buffer is reused for every item. Rows.Add copies the array's values into the
                // new row, so later overwrites do not change rows already added.
                object[] values = new object[properties.Count];
                foreach (T item in data)
                {
                    for (int i = 0; i < values.Length; i++)
                    {
                        values[i] = properties[i].GetValue(item);
                    }

                    dataTable.Rows.Add(values);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryViewerForm", "GenerateTransposedTable", ex);
            }

            return dataTable;
        }

        /// <summary>
        /// Decodes the base64 text into a MemoryStream positioned at 0, which the caller then owns.
        /// Invalid base64 throws FormatException from Convert.FromBase64String.
        /// </summary>
        private Stream FromBase64ToStream(string pngBase64)
        {
            byte[] bytes = Convert.FromBase64String(pngBase64);
            return new MemoryStream(bytes);
        }

        /// <summary>
        /// Loads a logo image from a fixed local path, re-encodes it as PNG and inserts it into the
        /// first worksheet of the existing workbook at excelFileName. The file must already exist:
        /// Open does not create it, and the logo goes only into the first worksheet part found.
        /// </summary>
        public void exportwithLogo()
        {
            /// Image copy into stream
            string localFilePath = @"C:\GenC2\GenC2.Client\Core\Images\pelvera_logo.png";
            using (var bitmap = new Bitmap(localFilePath))
            {
                using (var ms = new MemoryStream())
                {
                    // Saving through Bitmap normalizes whatever format the file had into PNG
                    // bytes. Those bytes then pass through base64 to get a fresh stream for
                    // InsertImage.
                    bitmap.Save(ms, ImageFormat.Png);
                    var byteImage = ms.ToArray();
                    string PNGBase64 = Convert.ToBase64String(byteImage);
                    Stream stream = this.FromBase64ToStream(PNGBase64);

                    // Opened read-write, because InsertImage adds an image part and drawing to the
                    // package.
                    using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Open(excelFileName, true))
                    {
                        ///Insert Image;
                        var wbPart = spreadsheetDocument.WorkbookPart;
                        // First() throws InvalidOperationException when the workbook has no
                        // worksheet parts.
                        var wsPart = wbPart.WorksheetParts.First();
                        InsertImage(wsPart, 0, 0, 1, 0, stream);
                        spreadsheetDocument.WorkbookPart.Workbook.Save();
                        spreadsheetDocument.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Creates a new one-sheet workbook at excelFileName. The sheet is filled with SAX-style
        /// writes driven by the reader's schema table. This method needs only excelFileName;
        /// connectionString is never used, because its UpdateWorksheet call passes a null query.
        /// </summary>
        public async Task CreateExcelDocument(string worksheetName, DataTableReader dataReader, [Optional]CancellationToken token, [Optional]Action<string> progress)
        {
            List<List<string>> worksheetCells = new List<List<string>>();
            using (var spreadsheet = SpreadsheetDocument.Create(excelFileName, SpreadsheetDocumentType.Workbook))
            {
                var workbookPart = spreadsheet.AddWorkbookPart();
                workbookPart.Workbook = new Workbook();

                var worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                worksheetPart.Worksheet = new Worksheet();
                var workSheet = worksheetPart.Worksheet;

                var worksheetId = workbookPart.GetIdOfPart(worksheetPart);

                // The Sheets list in the workbook names each sheet and points at its part through
                // the relationship id from GetIdOfPart. Without this entry the worksheet part
                // would not appear as a sheet.
                var sheets = (Sheets)spreadsheet.WorkbookPart.Workbook.AppendChild(new Sheets());
                var sheet = new Sheet() { Id = worksheetId, SheetId = 1, Name = worksheetName !=null ? worksheetName : "Sheet1" };
                spreadsheet.WorkbookPart.Workbook.GetFirstChild<Sheets>().Append(sheet);

                // OpenXmlWriter streams the part's XML directly. The Start and End calls below
                // must pair up exactly: Worksheet, then SheetData, then one Row per schema row.
                OpenXmlWriter writer = OpenXmlWriter.Create(worksheetPart);
                using (writer)
                {
                    writer.WriteStartElement(new Worksheet());
                    writer.WriteStartElement(new SheetData());

                    // GetSchemaTable returns one row per column of the reader's result. Each such
                    // row becomes one sheet row, and the reader's data rows are not enumerated
                    // here.
                    foreach (DataRow dr in dataReader.GetSchemaTable().Rows)
                    {
                        writer.WriteStartElement(new Row());
                        for (int i = 0; i < dr.Table.Columns.Count; i++)
                        {
                            byte[] byteData;
                            Image img;
                            // Every value in the schema row is compared against three marker
                            // strings. Matching values trigger a side effect, and any other value
                            // becomes a cell.
                            switch (dr[i].ToString())
                            {
                                case "ColumnSize":
                                    // Scans every schema row for a "Width" column and sets the
                                    // width of sheet column i to that value. For example, with i =
                                    // 2 and a Width of 15, column index 2 gets width 15; a later
                                    // row's Width for the same index overwrites it.
                                    foreach (DataRow dataRow in dr.Table.Rows)
                                    {
                                        foreach (DataColumn dc in dr.Table.Columns)
                                        {
                                            var value = dataRow[dc];
                                            if (dc.ToString().Equals("Width"))
                                            {
                                                // UInt32.Parse(i.ToString()) turns the non-negative
                                                // loop index into the uint column index that
                                                // SetColumnWidth matches on Min and Max.
                                                this.SetColumnWidth(worksheetPart.Worksheet, UInt32.Parse(i.ToString()), Convert.ToDouble(value));
                                            }
                                        }
                                    }

                                    break;
                                case "ColumnColor":
                                    int rowIndex = 0;

                                    foreach (DataRow dataRow in dr.Table.Rows)
                                    {
                                        // k is the 1-based position of the schema row. The third
                                        // schema row gives k = 3, so its DxColor value goes to the
                                        // cell at column i, row 3.
                                        uint k = (uint)rowIndex + 1;
                                        foreach (DataColumn dc in dr.Table.Columns)
                                        {
                                            var value = dataRow[dc];
                                            if (dc.ToString().Equals("DxColor"))
                                            {
                                                this.FillCellColor(worksheetPart.Worksheet, UInt32.Parse(i.ToString()), k, Convert.ToString(value));
                                            }
                                        }

                                        rowIndex++;
                                    }

                                    break;
                                case "ReportLogo":
                                    // Needs a schema column named "Value" that holds a byte array.
                                    // Without one the indexer throws ArgumentException, and a
                                    // different type makes the cast throw InvalidCastException.
                                    byteData = (byte[])dr["Value"];
                                    img = this.ConvertToImage(byteData);
                                    var fileStream = new MemoryStream(byteData);
                                    // The image bytes go in under the fixed name "image.png". The
                                    // MemoryStream wraps byteData directly, with no copy.
                                    this.SaveImage(workbookPart, worksheetPart, "image.png", fileStream);

                                    break;

                                default:
                                    // The cell's reference is the value's own text, and its
                                    // content is the value at position 3 of the same schema row,
                                    // written with style index 2.
                                    CreateCell(dr[i].ToString(), dr[3].ToString(), ref writer, 2);

                                    break;
                            }
                        }

                        // Closes the Row opened for this schema row, even when every value in it
                        // was a marker and no cell was written.
                        writer.WriteEndElement();
                    }

                    // Closes SheetData, then Worksheet, in reverse order of opening, so the part's
                    // XML is well formed.
                    writer.WriteEndElement();
                    writer.WriteEndElement();
                }

                // A null query makes UpdateWorksheet return before it opens anything. Calling it
                // here, while this package is still open, therefore never touches excelFileName.
                await UpdateWorksheet(worksheetName, null, 1);

                spreadsheet.WorkbookPart.Workbook.Save();
                spreadsheet.Close();
            }
        }

        /// <summary>
        /// Writes one cell with DataType String, so the CellValue text is taken as written. The
        /// column argument is used as the CellReference exactly as given.
        /// </summary>
        private static void CreateCell(string column, string itemValue, ref OpenXmlWriter writer, int styleIndex)
        {

            //write a cell containing a string value
            var cell = new Cell
            {
                CellValue = new CellValue(itemValue),
                CellReference = column,
                DataType = CellValues.String,
                StyleIndex = (uint)styleIndex
            };
            writer.WriteElement(cell);
        }

        /// <summary>
        /// OOXML boolean cells expect "1" or "0" as their value text.
        /// </summary>
        private static void CreateCellBool(string column, string itemValue, ref OpenXmlWriter writer, int styleIndex)
        {

            //write a cell containing a boolean value
            var cell = new Cell
            {
                CellValue = new CellValue(itemValue),
                CellReference = column,
                DataType = CellValues.Boolean,
                StyleIndex = (uint)styleIndex
            };
            writer.WriteElement(cell);
        }

        /// <summary>
        /// OOXML number cells expect numeric text with a period as the decimal separator, so
        /// culture-formatted numbers may not load as numbers.
        /// </summary>
        private static void CreateCellNumber(string column, string itemValue, ref OpenXmlWriter writer, int styleIndex)
        {
            //write a cell containing a number value
            var cell = new Cell
            {
                CellValue = new CellValue(itemValue),
                CellReference = column,
                DataType = CellValues.Number,
                StyleIndex = (uint)styleIndex
            };
            writer.WriteElement(cell);
        }

        /// <summary>
        /// Opens the file read-only and streams the first worksheet part, collecting the raw text
        /// of each CellValue in document order. For shared-string cells that text is the
        /// shared-string index, not the string itself. Only the first worksheet part is read.
        /// </summary>
        public List<string> ReadExcelFile(string fileName)
        {
            List<string> values = new List<string>();
            using (SpreadsheetDocument spreadSheetDocument = SpreadsheetDocument.Open(fileName, false))
            {
                WorkbookPart workbookPart = spreadSheetDocument.WorkbookPart;
                WorksheetPart worksheetPart = workbookPart.WorksheetParts.First();
                OpenXmlReader reader = OpenXmlReader.Create(worksheetPart);
                while (reader.Read())
                {
                    if (reader.ElementType == typeof(CellValue))
                    {
                        values.Add(reader.GetText());
                    }
                }
            }

            return values;
        }

        /// <summary>
        /// OOXML date cells expect ISO 8601 text as their value.
        /// </summary>
        private static void CreateCellDate(string column, string itemValue, ref OpenXmlWriter writer, int styleIndex)
        {
            //write a cell containing a DateTime value
            var cell = new Cell
            {
                CellValue = new CellValue(itemValue),
                CellReference = column,
                DataType = CellValues.Date,
                StyleIndex = (uint)styleIndex
            };
            writer.WriteElement(cell);
        }

        /// <summary>
        /// Same build as CreateExcelDocument, with two differences: cell values come from position
        /// 1 of each schema row, and style index 3 is used. The logo stream here is disposed after
        /// SaveImage.
        /// </summary>
        public async Task CreateCompareExcel(string worksheetName, DataTableReader dataReader, CancellationToken token, [Optional]Action<string> progress)
        {
            using (var spreadsheet = SpreadsheetDocument.Create(excelFileName, SpreadsheetDocumentType.Workbook))
            {
                var workbookPart = spreadsheet.AddWorkbookPart();
                workbookPart.Workbook = new Workbook();

                var worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                worksheetPart.Worksheet = new Worksheet();
                var workSheet = worksheetPart.Worksheet;

                var worksheetId = workbookPart.GetIdOfPart(worksheetPart);

                var sheets = (Sheets)spreadsheet.WorkbookPart.Workbook.AppendChild(new Sheets());
                var sheet = new Sheet() { Id = worksheetId, SheetId = 1, Name = worksheetName !=null ? worksheetName : "Sheet1" };
                spreadsheet.WorkbookPart.Workbook.GetFirstChild<Sheets>().Append(sheet);

                OpenXmlWriter writer = OpenXmlWriter.Create(worksheetPart);
                using (writer)
                {
                    writer.WriteStartElement(new Worksheet());
                    writer.WriteStartElement(new SheetData());

                    foreach (DataRow dr in dataReader.GetSchemaTable().Rows)
                    {
                        writer.WriteStartElement(new Row());
                        for (int i = 0; i < dr.Table.Columns.Count; i++)
                        {
                            byte[] byteData;
                            Image img;
                            switch (dr[i].ToString())
                            {
                                case "ColumnSize":
                                    int rowIndex = 0;

                                    foreach (DataRow dataRow in dr.Table.Rows)
                                    {
                                        foreach (DataColumn dc in dr.Table.Columns)
                                        {
                                            var value = dataRow[dc];
                                            if (dc.ToString().Equals("Width"))
                                            {
                                                this.SetColumnWidth(worksheetPart.Worksheet, UInt32.Parse(i.ToString()), Convert.ToDouble(value));
                                            }
                                        }
                                        rowIndex++;
                                    }
                                    break;

                                case "ColumnColor":
                                    int rowIndex1 = 0;

                                    foreach (DataRow dataRow in dr.Table.Rows)
                                    {
                                        uint k = (uint)rowIndex1 + 1;
                                        foreach (DataColumn dc in dr.Table.Columns)
                                        {
                                            var value = dataRow[dc];
                                            if (dc.ToString().Equals("DxColor"))
                                            {
                                                this.FillCellColor(worksheetPart.Worksheet, UInt32.Parse(i.ToString()), k, Convert.ToString(value));
                                            }
                                        }

                                        rowIndex1++;
                                    }

                                    break;

                                case "ReportLogo":
                                    byteData = (byte[])dr["Value"];
                                    img = this.ConvertToImage(byteData);

                                    using (var ms = new MemoryStream(byteData))
                                    {
                                        this.SaveImage(workbookPart, worksheetPart, "image.png", ms);
                                    }

                                    break;

                                default:
                                    // Position 1 of the schema row supplies the cell content, and
                                    // the value itself supplies the cell reference.
                                    CreateCell(dr[i].ToString(), dr[1].ToString(), ref writer, 3);

                                    break;
                            }
                        }

                        writer.WriteEndElement();
                    }

                    writer.WriteEndElement();
                    writer.WriteEndElement();
                }

                // The null query makes UpdateWorksheet return at once, so token and progress are
                // handed on but never reach any work.
                await UpdateWorksheet(worksheetName, null, 1, token, progress);

                spreadsheet.WorkbookPart.Workbook.Save();
                spreadsheet.Close();
            }
        }

        /// <summary>
        /// Looks up the job to name the sheet, then writes a single-sheet workbook from the
        /// reader's schema rows. No follow-up queries run. When no Jobs row has uniqueId equal to
        /// jobId, worksheetName stays string.Empty, which is not null, so the "Sheet1" fallback
        /// below does not apply and the sheet name is empty.
        /// </summary>
        public async Task CreateScheduleReport(DataTableReader dataReader, int scope, int jobId)
        {
            string worksheetName = string.Empty, reportName = string.Empty, filepath = string.Empty;
            using (SharePointContext entities = new SharePointContext(connectionString))
            {
                // The query is deferred. Count() and each FirstOrDefault() send it to the database
                // separately, all inside the using, while the context is still alive.
                var report = (from r in entities.Jobs
                              where r.uniqueId == jobId
                              select r);

                if (report.Count() > 0)
                {
                    worksheetName = report.FirstOrDefault().JobType;
                    reportName = report.FirstOrDefault().JobName;
                    filepath = excelFileName;
                }
            }

            // FileInfo resolves a relative excelFileName against the current directory, so the
            // package is created at the full path.
            FileInfo fileInfo = new FileInfo(excelFileName);
            using (var spreadsheet = SpreadsheetDocument.Create(fileInfo.FullName, SpreadsheetDocumentType.Workbook))
            {
                var workbookPart = spreadsheet.AddWorkbookPart();
                workbookPart.Workbook = new Workbook();

                var worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                worksheetPart.Worksheet = new Worksheet();
                var workSheet = worksheetPart.Worksheet;

                var worksheetId = workbookPart.GetIdOfPart(worksheetPart);

                var sheets = (Sheets)spreadsheet.WorkbookPart.Workbook.AppendChild(new Sheets());
                var sheet = new Sheet() { Id = worksheetId, SheetId = 1, Name = worksheetName !=null ? worksheetName : "Sheet1" };
                spreadsheet.WorkbookPart.Workbook.GetFirstChild<Sheets>().Append(sheet);

                OpenXmlWriter writer = OpenXmlWriter.Create(worksheetPart);
                using (writer)
                {
                    writer.WriteStartElement(new Worksheet());
                    writer.WriteStartElement(new SheetData());

                    foreach (DataRow dr in dataReader.GetSchemaTable().Rows)
                    {
                        writer.WriteStartElement(new Row());
                        for (int i = 0; i < dr.Table.Columns.Count; i++)
                        {
                            byte[] byteData;
                            Image img;
                            switch (dr[i].ToString())
                            {
                                case "ColumnSize":
                                    int rowIndex = 0;

                                    foreach (DataRow dataRow in dr.Table.Rows)
                                    {
                                        foreach (DataColumn dc in dr.Table.Columns)
                                        {
                                            var value = dataRow[dc];
                                            if (dc.ToString().Equals("Width"))
                                            {
                                                this.SetColumnWidth(worksheetPart.Worksheet, UInt32.Parse(i.ToString()), Convert.ToDouble(value));
                                            }
                                        }

                                        rowIndex++;
                                    }

                                    break;

                                case "ColumnColor":
                                    int rowIndex1 = 0;

                                    foreach (DataRow dataRow in dr.Table.Rows)
                                    {
                                        uint k = (uint)rowIndex1 + 1;
                                        foreach (DataColumn dc in dr.Table.Columns)
                                        {
                                            var value = dataRow[dc];
                                            if (dc.ToString().Equals("DxColor"))
                                            {
                                                this.FillCellColor(worksheetPart.Worksheet, UInt32.Parse(i.ToString()), k, Convert.ToString(value));
                                            }
                                        }

                                        rowIndex1++;
                                    }

                                    break;

                                case "ReportLogo":
                                    byteData = (byte[])dr["Value"];
                                    img = this.ConvertToImage(byteData);

                                    using (var ms = new MemoryStream(byteData))
                                    {
                                        this.SaveImage(workbookPart, worksheetPart, "image.png", ms);
                                    }

                                    break;

                                default:
                                    // As in CreateCompareExcel, position 1 of the schema row
                                    // supplies the value, with style index 3.
                                    CreateCell(dr[i].ToString(), dr[1].ToString(), ref writer, 3);

                                    break;
                            }
                        }

                        writer.WriteEndElement();
                    }

                    writer.WriteEndElement();
                    writer.WriteEndElement();
                }

                // Saves and closes without calling UpdateWorksheet, so this report holds only the
                // schema-driven sheet.
                spreadsheet.WorkbookPart.Workbook.Save();
                spreadsheet.Close();
            }
        }

        /// <summary>
        /// Writes a first sheet named "VSPM" from the reader's schema rows and closes the file. It
        /// then runs export-type-specific SQL through UpdateWorksheet against the same file.
        /// selectedtreeNode is concatenated into the ScopeExport queries, and the JCompareExport
        /// queries use the jobId field rather than the jobId parameter.
        /// </summary>
        public async Task CreateExcel(DataTableReader dataReader, int? jobId, int selectedtreeNode, [Optional]CancellationToken token, [Optional]Action<string> progress)
        {
            string IdclientStr = WebConfigurationManager.AppSettings["ClientID"];
            using (var spreadsheet = SpreadsheetDocument.Create(excelFileName, SpreadsheetDocumentType.Workbook))
            {
                var workbookPart = spreadsheet.AddWorkbookPart();
                workbookPart.Workbook = new Workbook();

                var worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                worksheetPart.Worksheet = new Worksheet();
                var workSheet = worksheetPart.Worksheet;

                var worksheetId = workbookPart.GetIdOfPart(worksheetPart);

                var sheets = (Sheets)spreadsheet.WorkbookPart.Workbook.AppendChild(new Sheets());

                // index is the schema-row position used for cell values. It is 1 normally and 2
                // for ScopeExport, so the same reader yields different cell contents per export
                // type.
                int index = 1;
                // The first sheet is always named "VSPM", and the UpdateWorksheet calls below look
                // it up by that name.
                var sheet = new Sheet() { Id = worksheetId, SheetId = 1, Name = "VSPM" };
                spreadsheet.WorkbookPart.Workbook.GetFirstChild<Sheets>().Append(sheet);

                // ScopeExport adds a second worksheet part holding an empty SheetData and
                // registers it as SheetId 2. The writer below writes only to the first part, so
                // nothing else fills this one within this method.
                if (this.exportType == ExportType.ScopeExport)
                {
                    index = 2;
                    var scopeWorksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                    scopeWorksheetPart.Worksheet = new Worksheet(new SheetData());
                    var scopeWorksheetId = workbookPart.GetIdOfPart(scopeWorksheetPart);
                    if (this.nodeHasChildren == true || this.nodeHasChildren == false)
                    {
                        sheet = new Sheet() { Id = scopeWorksheetId, SheetId = 2, Name = "Scope Export" };
                    }
                    else
                    {
                        sheet = new Sheet() { Id = scopeWorksheetId, SheetId = 2, Name = "Node Export" };
                    }

                    spreadsheet.WorkbookPart.Workbook.GetFirstChild<Sheets>().Append(sheet);
                }

                OpenXmlWriter writer = OpenXmlWriter.Create(worksheetPart);
                using (writer)
                {
                    writer.WriteStartElement(new Worksheet());
                    writer.WriteStartElement(new SheetData());

                    foreach (DataRow dr in dataReader.GetSchemaTable().Rows)
                    {
                        writer.WriteStartElement(new Row());
                        for (int i = 0; i < dr.Table.Columns.Count; i++)
                        {
                            byte[] byteData;
                            Image img;
                            switch (dr[i].ToString())
                            {
                                case "ColumnSize":
                                    int rowIndex = 0;

                                    foreach (DataRow dataRow in dr.Table.Rows)
                                    {
                                        foreach (DataColumn dc in dr.Table.Columns)
                                        {
                                            var value = dataRow[dc];
                                            if (dc.ToString().Equals("Width"))
                                            {
                                                this.SetColumnWidth(worksheetPart.Worksheet, UInt32.Parse(i.ToString()), Convert.ToDouble(value));
                                            }
                                        }

                                        rowIndex++;
                                    }

                                    break;

                                case "ColumnColor":
                                    int rowIndex1 = 0;

                                    foreach (DataRow dataRow in dr.Table.Rows)
                                    {
                                        uint k = (uint)rowIndex1 + 1;
                                        foreach (DataColumn dc in dr.Table.Columns)
                                        {
                                            var value = dataRow[dc];
                                            if (dc.ToString().Equals("DxColor"))
                                            {
                                                this.FillCellColor(worksheetPart.Worksheet, UInt32.Parse(i.ToString()), k, Convert.ToString(value));
                                            }
                                        }

                                        rowIndex1++;
                                    }

                                    break;

                                case "ReportLogo":
                                    byteData = (byte[])dr["Value"];
                                    img = this.ConvertToImage(byteData);

                                    using (var ms = new MemoryStream(byteData))
                                    {
                                        this.SaveImage(workbookPart, worksheetPart, "image.png", ms);
                                    }

                                    break;

                                default:
                                    // Cell content comes from position index (1 or 2) of the
                                    // schema row.
                                    CreateCell(dr[i].ToString(), dr[index].ToString(), ref writer, 3);

                                    break;
                            }
                        }

                        writer.WriteEndElement();
                    }

                    writer.WriteEndElement();
                    writer.WriteEndElement();
                }

                // The follow-up queries reopen excelFileName by path, so this package is saved and
                // closed first. The using's later Dispose finds it already closed.
                spreadsheet.WorkbookPart.Workbook.Save();
                spreadsheet.Close();

                string query = string.Empty;

                switch (this.exportType)
                {
                    // The query unions the services of the selected scope with one summary row
                    // from FarmInformation. ORDER BY 1 DESC sorts the result on SubscriptionName,
                    // descending.
                    case ExportType.ScopeExport:

                        if (this.nodeHasChildren == true || this.nodeHasChildren == false)
                        {
                            query = "select COALESCE(subscription.Name, '') as SubscriptionName, COALESCE(FarmInformation.FarmUrl, '') as FarmUrl, COALESCE(ObjectName, '') as ObjectName, COALESCE(Status, '') as InstanceStatus, COALESCE(ServiceAccount, '') as ServiceAccount, COALESCE(Server, '') as Computer, COALESCE(Role, '') as Role, COALESCE(SPServers.OS, '') as OS, COALESCE(SPServers.ServerType, '') as ServerType, COALESCE(SPServers.Ram, '') as Ram, isnull(SPServers.CPUInstalled,'') as CPUInstalled from inventoryservices inner join InventoryScopes on InventoryScopes.Id = InventoryServices.InventoryScopeId inner join FarmInformation on InventoryScopes.FarmInfoId = FarmInformation.FarmInfoId left join subscription on farminformation.subscriptionid = subscription.subscriptionid left join SPServers on SPServers.Server = InventoryServices.Server where Inventoryservices.InventoryScopeId = " + selectedtreeNode + " union SELECT top 1 COALESCE(subscription.Name, '') as SubscriptionName, COALESCE(FarmUrl, '') as FarmUrl, 'Schedule Report', '', '', '', '', '', '', '', '' FROM FarmInformation inner join Subscription on farminformation.Subscriptionid = subscription.SubscriptionId ORDER BY 1 DESC";
                        }
                        else
                        {
                            query = "SELECT CASE WHEN (SELECT  Name FROM SharePointFarm WHERE FarmId = (select Top 1 FarmInfoId from ExportedStatusDetails)) IS NULL THEN 'OnPremFarm' ELSE (SELECT Name FROM SharePointFarm WHERE FarmId = (select Top 1 FarmInfoId from ExportedStatusDetails)) END as SubscriptionName,case when (SELECT FarmUrl FROM SharePointFarm WHERE FarmId =(select Top 1 FarmInfoId from ExportedStatusDetails)) is null then (SELECT FarmUrl FROM FarmInformation WHERE FarmInfoId = (select Top 1 FarmInfoId from ExportedStatusDetails)) else (SELECT FarmUrl FROM SharePointFarm WHERE FarmId =(select Top 1 FarmInfoId from ExportedStatusDetails))end as FarmUrl, COALESCE(ObjectName, '') as ObjectName, COALESCE(InstanceStatus, '') as InstanceStatus, COALESCE(ServiceAccount, '') as ServiceAccount, COALESCE(Server, '') as Computer, COALESCE(Role, '') as Role, COALESCE(SPServers.OS, '') as OS, COALESCE(SPServers.ServerType, '') as ServerType, COALESCE(SPServers.Ram, '') as Ram, isnull(SPServers.CPUInstalled,'') as CPUInstalled from Inventoryservices join ExportedStatusDetails on ExportedStatusDetails.FarmExportId = Inventoryservices.FarmExportId left join SPServers on SPServers.Server = InventoryServices.Server where Inventoryservices.SnapShotId = " + selectedtreeNode + " union SELECT top 1 COALESCE(subscription.Name, '') as SubscriptionName,COALESCE(FarmUrl, '') as FarmUrl, 'Schedule Report', '', '', '', '', '', '', '', '' FROM FarmInformation inner join Subscription on farminformation.Subscriptionid = subscription.SubscriptionId ORDER BY 1 DESC";
                        }


                        // "VSPM" already exists, so UpdateWorksheet takes its
                        // GetWorksheetPartByName branch and writes into the first sheet. SheetId 2
                        // makes it read cell values from position 2 of each schema row.
                        await UpdateWorksheet("VSPM", query, 2, token, progress);

                        break;
                    // Five queries run in sequence against the "VSPM" sheet. Their SheetId
                    // arguments (2, 3, 4, 4, 5) only choose the schema-row position that supplies
                    // cell values.
                    case ExportType.JCompareExport:

                        // The jobId field is interpolated into the SQL, so the solutions listed
                        // belong to the extracts of that job.
                        string installedSolutionQry = $@"select ExtractInformation.FarmExportId, farmsolutions.Name as SolutionName, SPSolutionInformation.Deployed from farmsolutions join SPSolutionInformation on farmsolutions.Id = SPSolutionInformation.SolutionId and SPSolutionInformation.FarmExportId = FarmSolutions.FarmExportId and farmsolutions.FarmExportId = SPSolutionInformation.FarmExportId join ExtractInformation on ExtractInformation.FarmExportId = SPSolutionInformation.FarmExportId and ExtractInformation.FarmExportId = farmsolutions.FarmExportId and ExtractInformation.FarmExportId = SPSolutionInformation.FarmExportId where ExtractInformation.JobId = { this.jobId}";
                        await this.UpdateWorksheet("VSPM", installedSolutionQry, 2, token, progress);

                        // Only features whose DefinitionScope is below 2 are selected.
                        string featureActivatedQry =$@"select ExtractInformation.FarmExportId, farmsolutions.Name as SolutionName, SPFeatureInformation.Name, SPFeatureInformation.Status from SPFeatureInformation join ExtractInformation on ExtractInformation.FarmExportId = SPFeatureInformation.FarmExportId join farmsolutions on farmsolutions.FarmExportId = ExtractInformation.FarmExportId and SPFeatureInformation.SolutionId = farmsolutions.Id where SPFeatureInformation.DefinitionScope < 2 and ExtractInformation.JobId = { this.jobId}";

                        await this.UpdateWorksheet("VSPM", featureActivatedQry, 3, token, progress);
                        query = "select SPFarmInformation.FarmExportId,COALESCE(SPFarmInformation.FarmUrl, '') as FarmUrl, COALESCE(User_Limit, '') as UserLimit, COALESCE(Online, '') as IsOnline, COALESCE(ReadOnly, '') as IsReadonly, COALESCE(OfflineAvailability, '') as Offline, COALESCE(OfflineDescription, '') as SQLdescription from SPContentInformation inner join SPFarmInformation on SPFarmInformation.FarmExportId = SPContentInformation.FarmExportId join ExtractInformation on ExtractInformation.FarmExportId = SPContentInformation.FarmExportId where ExtractInformation.JobId = " + this.jobId + "";
                        await this.UpdateWorksheet("VSPM", query, 4, token, progress);

                        query = "select SPFarmInformation.FarmExportId,COALESCE(SPFarmInformation.FarmUrl, '') as FarmUrl, COALESCE(User_Limit, '') as UserLimit, COALESCE(Online, '') as IsOnline, COALESCE(ReadOnly, '') as IsReadonly, COALESCE(OfflineAvailability, '') as Offline, COALESCE(OfflineDescription, '') as SQLdescription, COALESCE(SPFarmInformation.FarmUrl, '') as FarmUrl from SPContentInformation inner join SPFarmInformation on SPFarmInformation.FarmExportId = SPContentInformation.FarmExportId join ExtractInformation on ExtractInformation.FarmExportId = SPContentInformation.FarmExportId where ExtractInformation.JobId = " + this.jobId + "";
                        await this.UpdateWorksheet("VSPM", query, 4, token, progress);
                        query = "select SPContentInformation.FarmExportId,COALESCE(SPFarmInformation.FarmUrl, '') as FarmUrl, SPContentInformation.Url, COALESCE(SPContentInformation.FileSizeMB, '') as FileSizeMB, COALESCE(SPContentInformation.SiteVisitsWeek, '') as SiteVisitsWeek, COALESCE(SPContentInformation.SiteCreated, '') as SiteCreated from SPWebInformation inner join SPContentInformation on SPContentInformation.WebSiteId = SPWebInformation.WebSiteId inner join SPFarmInformation on SPFarmInformation.FarmExportId = SPContentInformation.FarmExportId join ExtractInformation on ExtractInformation.FarmExportId = SPContentInformation.FarmExportId where ExtractInformation.JobId = " + this.jobId + "";
                        await this.UpdateWorksheet("VSPM", query, 5, token, progress);

                        break;
                    // ScheduleReport and InventoryATExport add nothing after the first sheet, the
                    // same as the default case.
                    case ExportType.ScheduleReport:

                        break;
                    case ExportType.InventoryATExport:

                        break;

                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Runs query on connectionString and writes the resulting reader's schema rows into the
        /// sheet named worksheetName, reusing it when present and otherwise taking the part from
        /// GetSheetName. SheetId is not a sheet id here. It is the schema-row position that
        /// supplies each cell's content.
        /// </summary>
        public async Task UpdateWorksheet(string worksheetName, string query, int SheetId, [Optional]CancellationToken token, [Optional]Action<string> progress)
        {
            if (query == null)
            {
                return;
            }
            using (var connection = new System.Data.SqlClient.SqlConnection(connectionString))
            {
                connection.Open();

                using (var cmd = connection.CreateCommand())
                {
                    // The query runs before the workbook is opened. A SQL error, or an empty
                    // query (InvalidOperationException from ExecuteReaderAsync), therefore
                    // leaves the file untouched; a null query returns before the connection opens.
                    cmd.CommandText = query;
                    using (var dataReader = await cmd.ExecuteReaderAsync())
                    {
                        // ReadExcelFile opens and fully closes its own read-only package before
                        // the read-write Open below.
                        var sheets = this.ReadExcelFile(excelFileName);
                        using (var spreadsheet = SpreadsheetDocument.Open(excelFileName, true))
                        {
                            var workbookPart = spreadsheet.WorkbookPart;
                            WorksheetPart wsPart;

                            // Sheets are matched by exact name, and the first match decides which
                            // branch runs.
                            if (spreadsheet.WorkbookPart.Workbook.Descendants<Sheet>().FirstOrDefault(r => r.Name == worksheetName) == null)
                            {
                                // With no sheet of this name, GetSheetName's result is the part
                                // the writer targets.
                                wsPart = GetSheetName(workbookPart, worksheetName);

                                OpenXmlWriter writer = OpenXmlWriter.Create(wsPart);
                                using (writer)
                                {
                                    writer.WriteStartElement(new Worksheet());
                                    writer.WriteStartElement(new SheetData());

                                    // The schema table of the SqlDataReader has one row per column
                                    // of the query's result. A query returning eleven columns, as
                                    // the ScopeExport one does, yields eleven sheet rows.
                                    foreach (DataRow dr in dataReader.GetSchemaTable().Rows)
                                    {
                                        writer.WriteStartElement(new Row());
                                        for (int i = 0; i < dr.Table.Columns.Count; i++)
                                        {
                                            byte[] byteData;
                                            Image img;
                                            switch (dr[i].ToString())
                                            {
                                                case "ColumnSize":
                                                    int rowIndex = 0;

                                                    foreach (DataRow dataRow in dr.Table.Rows)
                                                    {
                                                        foreach (DataColumn dc in dr.Table.Columns)
                                                        {
                                                            var value = dataRow[dc];
                                                            if (dc.ToString().Equals("Width"))
                                                            {
                                                                this.SetColumnWidth(wsPart.Worksheet, UInt32.Parse(i.ToString()), Convert.ToDouble(value));
                                                            }
                                                        }

                                                        rowIndex++;
                                                    }

                                                    break;

                                                case "ColumnColor":
                                                    int rowIndex1 = 0;

                                                    foreach (DataRow dataRow in dr.Table.Rows)
                                                    {
                                                        uint k = (uint)rowIndex1 + 1;
                                                        foreach (DataColumn dc in dr.Table.Columns)
                                                        {
                                                            var value = dataRow[dc];
                                                            if (dc.ToString().Equals("DxColor"))
                                                            {
                                                                this.FillCellColor(wsPart.Worksheet, UInt32.Parse(i.ToString()), k, Convert.ToString(value));
                                                            }
                                                        }

                                                        rowIndex1++;
                                                    }

                                                    break;

                                                case "ReportLogo":
                                                    byteData = (byte[])dr["Value"];
                                                    img = this.ConvertToImage(byteData);

                                                    using (var ms = new MemoryStream(byteData))
                                                    {
                                                        this.SaveImage(workbookPart, wsPart, "image.png", ms);
                                                    }

                                                    break;

                                                default:
                                                    // For example, SheetId 4 takes position 4 of the
                                                    // schema row as the content. A SheetId at or beyond
                                                    // the schema table's column count throws
                                                    // IndexOutOfRangeException.
                                                    CreateCell(dr[i].ToString(), dr[SheetId].ToString(), ref writer, 3);

                                                    break;
                                            }
                                        }

                                        writer.WriteEndElement();
                                    }

                                    writer.WriteEndElement();
                                    writer.WriteEndElement();
                                }
                            }
                            else
                            {
                                // An existing sheet of this name is resolved through
                                // GetWorksheetPartByName, and its part is then written by the same
                                // loop.
                                wsPart = this.GetWorksheetPartByName(spreadsheet, worksheetName);

                                OpenXmlWriter writer = OpenXmlWriter.Create(wsPart);
                                using (writer)
                                {
                                    writer.WriteStartElement(new Worksheet());
                                    writer.WriteStartElement(new SheetData());
                                    foreach (DataRow dr in dataReader.GetSchemaTable().Rows)
                                    {
                                        writer.WriteStartElement(new Row());
                                        for (int i = 0; i < dr.Table.Columns.Count; i++)
                                        {
                                            byte[] byteData;
                                            Image img;
                                            switch (dr[i].ToString())
                                            {
                                                case "ColumnSize":
                                                    int rowIndex = 0;

                                                    foreach (DataRow dataRow in dr.Table.Rows)
                                                    {
                                                        foreach (DataColumn dc in dr.Table.Columns)
                                                        {
                                                            var value = dataRow[dc];
                                                            if (dc.ToString().Equals("Width"))
                                                            {
                                                                this.SetColumnWidth(wsPart.Worksheet, UInt32.Parse(i.ToString()), Convert.ToDouble(value));
                                                            }
                                                        }

                                                        rowIndex++;
                                                    }

                                                    break;

                                                case "ColumnColor":
                                                    int rowIndex1 = 0;

                                                    foreach (DataRow dataRow in dr.Table.Rows)
                                                    {
                                                        uint k = (uint)rowIndex1 + 1;
                                                        foreach (DataColumn dc in dr.Table.Columns)
                                                        {
                                                            var value = dataRow[dc];
                                                            if (dc.ToString().Equals("DxColor"))
                                                            {
                                                                this.FillCellColor(wsPart.Worksheet, UInt32.Parse(i.ToString()), k, Convert.ToString(value));
                                                            }
                                                        }

                                                        rowIndex1++;
                                                    }

                                                    break;

                                                case "ReportLogo":
                                                    byteData = (byte[])dr["Value"];
                                                    img = this.ConvertToImage(byteData);
                                                    using (var ms = new MemoryStream(byteData))
                                                    {
                                                        this.SaveImage(workbookPart, wsPart, "image.png", ms);
                                                    }

                                                    break;

                                                default:
                                                    CreateCell(dr[i].ToString(), dr[SheetId].ToString(), ref writer, 3);

                                                    break;
                                            }
                                        }

                                        writer.WriteEndElement();
                                    }

                                    writer.WriteEndElement();
                                    writer.WriteEndElement();
                                }
                            }

                            // The package closes before the reader and connection are disposed, in
                            // the reverse order of opening.
                            spreadsheet.Close();
                        }
                    }

                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Same sheet-writing logic as UpdateWorksheet, but it takes a reader the caller already
        /// holds instead of running SQL. It neither opens a connection nor disposes the reader, so
        /// the caller keeps ownership of it.
        /// </summary>
        public async Task UpdateExcel(string worksheetName, DataTableReader dataReader, int SheetId, [Optional]CancellationToken token, [Optional]Action<string> progress)
        {
            var sheets = this.ReadExcelFile(excelFileName);
            using (var spreadsheet = SpreadsheetDocument.Open(excelFileName, true))
            {
                var workbookPart = spreadsheet.WorkbookPart;
                WorksheetPart wsPart;
                if (spreadsheet.WorkbookPart.Workbook.Descendants<Sheet>().FirstOrDefault(r => r.Name == worksheetName) == null)
                {
                    wsPart = GetSheetName(workbookPart, worksheetName);

                    OpenXmlWriter writer = OpenXmlWriter.Create(wsPart);
                    using (writer)
                    {
                        writer.WriteStartElement(new Worksheet());
                        writer.WriteStartElement(new SheetData());

                        foreach (DataRow dr in dataReader.GetSchemaTable().Rows)
                        {
                            writer.WriteStartElement(new Row());
                            for (int i = 0; i < dr.Table.Columns.Count; i++)
                            {
                                byte[] byteData;
                                Image img;
                                switch (dr[i].ToString())
                                {
                                    case "ColumnSize":
                                        int rowIndex = 0;

                                        foreach (DataRow dataRow in dr.Table.Rows)
                                        {
                                            foreach (DataColumn dc in dr.Table.Columns)
                                            {
                                                var value = dataRow[dc];
                                                if (dc.ToString().Equals("Width"))
                                                {
                                                    this.SetColumnWidth(wsPart.Worksheet, UInt32.Parse(i.ToString()), Convert.ToDouble(value));
                                                }
                                            }

                                            rowIndex++;
                                        }

                                        break;

                                    case "ColumnColor":
                                        int rowIndex1 = 0;

                                        foreach (DataRow dataRow in dr.Table.Rows)
                                        {
                                            uint k = (uint)rowIndex1 + 1;
                                            foreach (DataColumn dc in dr.Table.Columns)
                                            {
                                                var value = dataRow[dc];
                                                if (dc.ToString().Equals("DxColor"))
                                                {
                                                    this.FillCellColor(wsPart.Worksheet, UInt32.Parse(i.ToString()), k, Convert.ToString(value));
                                                }
                                            }

                                            rowIndex1++;
                                        }

                                        break;

                                    case "ReportLogo":
                                        byteData = (byte[])dr["Value"];
                                        img = this.ConvertToImage(byteData);

                                        using (var ms = new MemoryStream(byteData))
                                        {
                                            this.SaveImage(workbookPart, wsPart, "image.png", ms);
                                        }

                                        break;

                                    default:
                                        // SheetId again selects the schema-row position for cell
                                        // content, not a sheet.
                                        CreateCell(dr[i].ToString(), dr[SheetId].ToString(), ref writer, 3);

                                        break;
                                }
                            }

                            writer.WriteEndElement();
                        }

                        writer.WriteEndElement();
                        writer.WriteEndElement();
                    }
                }
                else
                {
                    // The sheet already exists, so its part comes from GetWorksheetPartByName.
                    wsPart = this.GetWorksheetPartByName(spreadsheet, worksheetName);

                    OpenXmlWriter writer = OpenXmlWriter.Create(wsPart);
                    using (writer)
                    {
                        writer.WriteStartElement(new Worksheet());
                        writer.WriteStartElement(new SheetData());

                        foreach (DataRow dr in dataReader.GetSchemaTable().Rows)
                        {
                            writer.WriteStartElement(new Row());
                            for (int i = 0; i < dr.Table.Columns.Count; i++)
                            {
                                byte[] byteData;
                                Image img;
                                switch (dr[i].ToString())
                                {
                                    case "ColumnSize":
                                        int rowIndex = 0;

                                        foreach (DataRow dataRow in dr.Table.Rows)
                                        {
                                            foreach (DataColumn dc in dr.Table.Columns)
                                            {
                                                var value = dataRow[dc];
                                                if (dc.ToString().Equals("Width"))
                                                {
                                                    this.SetColumnWidth(wsPart.Worksheet, UInt32.Parse(i.ToString()), Convert.ToDouble(value));
                                                }
                                            }

                                            rowIndex++;
                                        }

                                        break;

                                    case "ColumnColor":
                                        int rowIndex1 = 0;

                                        foreach (DataRow dataRow in dr.Table.Rows)
                                        {
                                            uint k = (uint)rowIndex1 + 1;
                                            foreach (DataColumn dc in dr.Table.Columns)
                                            {
                                                var value = dataRow[dc];
                                                if (dc.ToString().Equals("DxColor"))
                                                {
                                                    this.FillCellColor(wsPart.Worksheet, UInt32.Parse(i.ToString()), k, Convert.ToString(value));
                                                }
                                            }

                                            rowIndex1++;
                                        }

                                        break;

                                    case "ReportLogo":
                                        byteData = (byte[])dr["Value"];
                                        img = this.ConvertToImage(byteData);

                                        using (var ms = new MemoryStream(byteData))
                                        {
                                            this.SaveImage(workbookPart, wsPart, "image.png", ms);
                                        }

                                        break;

                                    default:
                                        CreateCell(dr[i].ToString(), dr[SheetId].ToString(), ref writer, 3);

                                        break;
                                }
                            }

                            writer.WriteEndElement();
                        }

                        writer.WriteEndElement();
                        writer.WriteEndElement();
                    }
                }


                // Closes without an explicit Workbook.Save call, unlike CreateWorkSheet.
                spreadsheet.Close();
            }
        }

        /// <summary>
        /// Reopens the existing workbook and writes the reader's schema rows into the part returned
        /// by GetSheetName. It does not first check whether a sheet of that name exists. Cell
        /// values come from position 1 of each schema row.
        /// </summary>
        public async Task CreateWorkSheet(string worksheetName, DataTableReader dataReader, [Optional]CancellationToken token, [Optional]Action<string> progress)
        {
            using (var spreadsheet = SpreadsheetDocument.Open(excelFileName, true))
            {
                var spreadsheetDocument = spreadsheet.WorkbookPart;
                var wsPart = GetSheetName(spreadsheetDocument, worksheetName);
                OpenXmlWriter writer = OpenXmlWriter.Create(wsPart);
                using (writer)
                {
                    writer.WriteStartElement(new Worksheet());
                    writer.WriteStartElement(new SheetData());

                    foreach (DataRow dr in dataReader.GetSchemaTable().Rows)
                    {
                        writer.WriteStartElement(new Row());
                        for (int i = 0; i < dr.Table.Columns.Count; i++)
                        {
                            byte[] byteData;
                            Image img;
                            switch (dr[i].ToString())
                            {
                                case "ColumnSize":
                                    int rowIndex = 0;

                                    foreach (DataRow dataRow in dr.Table.Rows)
                                    {
                                        foreach (DataColumn dc in dr.Table.Columns)
                                        {
                                            var value = dataRow[dc];
                                            if (dc.ToString().Equals("Width"))
                                            {
                                                SetColumnWidth(wsPart.Worksheet, UInt32.Parse(i.ToString()), Convert.ToDouble(value));
                                            }
                                        }

                                        rowIndex++;
                                    }

                                    break;

                                case "ColumnColor":
                                    int rowIndex1 = 0;

                                    foreach (DataRow dataRow in dr.Table.Rows)
                                    {
                                        uint k = (uint)rowIndex1 + 1;
                                        foreach (DataColumn dc in dr.Table.Columns)
                                        {
                                            var value = dataRow[dc];
                                            if (dc.ToString().Equals("DxColor"))
                                            {
                                                FillCellColor(wsPart.Worksheet, UInt32.Parse(i.ToString()), k, Convert.ToString(value));
                                            }
                                        }

                                        rowIndex1++;
                                    }

                                    break;

                                case "ReportLogo":
                                    byteData = (byte[])dr["Value"];
                                    img = this.ConvertToImage(byteData);
                                    using (MemoryStream ms = new MemoryStream(byteData))
                                    {
                                        // This call passes the SpreadsheetDocument itself, not its
                                        // WorkbookPart, to the SaveImage overload.
                                        SaveImage(spreadsheet, wsPart, "image.png", ms);
                                    }

                                    break;

                                default:
                                    CreateCell(dr[i].ToString(), dr[1].ToString(), ref writer, 3);

                                    break;
                            }
                        }

                        writer.WriteEndElement();
                    }

                    writer.WriteEndElement();
                    writer.WriteEndElement();
                }

                // Saves the workbook DOM before closing, so any changes made to the Workbook
                // element are persisted.
                spreadsheet.WorkbookPart.Workbook.Save();
                spreadsheet.Close();
            }
        }

        /// <summary>
        /// Runs query and writes the reader's schema rows into an existing sheet found by name,
        /// with sheetId choosing the schema-row position for cell values. A null or empty query
        /// reaches ExecuteReaderAsync, which throws before the file is opened.
        /// </summary>
        public async Task UpdateExcelDifferentSheet(string worksheetName, string query, int sheetId, [Optional]CancellationToken token, [Optional]Action<string> progress)
        {
            using (var connection = new System.Data.SqlClient.SqlConnection(connectionString))
            {
                connection.Open();

                using (var cmd = connection.CreateCommand())
                {
                    cmd.CommandText = query;
                    using (var dataReader = await cmd.ExecuteReaderAsync())
                    {
                        using (var spreadsheet = SpreadsheetDocument.Open(excelFileName, true))
                        {
                            var wbPart = spreadsheet.WorkbookPart.Workbook;
                            // The sheet must already exist. Otherwise FirstOrDefault yields null
                            // and reading Id throws NullReferenceException. The value taken is the
                            // relationship id, not the sheet's name.
                            string sheetName = wbPart.Descendants<Sheet>().FirstOrDefault(r => r.Name == worksheetName).Id.Value;
                            // GetPartById resolves the relationship id to the worksheet part, and
                            // the cast fails if the id points at another part type.
                            var wsPart = (WorksheetPart)spreadsheet.WorkbookPart.GetPartById(sheetName);
                            OpenXmlWriter writer = OpenXmlWriter.Create(wsPart);
                            using (writer)
                            {
                                writer.WriteStartElement(new Worksheet());
                                writer.WriteStartElement(new SheetData());

                                foreach (DataRow dr in dataReader.GetSchemaTable().Rows)
                                {
                                    writer.WriteStartElement(new Row());
                                    for (int i = 0; i < dr.Table.Columns.Count; i++)
                                    {
                                        byte[] byteData;
                                        Image img;
                                        // There is no "ReportLogo" case here, so that marker falls
                                        // to default and becomes an ordinary cell.
                                        switch (dr[i].ToString())
                                        {
                                            case "ColumnSize":
                                                int rowIndex = 0;

                                                foreach (DataRow dataRow in dr.Table.Rows)
                                                {
                                                    foreach (DataColumn dc in dr.Table.Columns)
                                                    {
                                                        var value = dataRow[dc];
                                                        if (dc.ToString().Equals("Width"))
                                                        {
                                                            this.SetColumnWidth(wsPart.Worksheet, UInt32.Parse(i.ToString()), Convert.ToDouble(value));
                                                        }
                                                    }

                                                    rowIndex++;
                                                }

                                                break;

                                            case "ColumnColor":
                                                int rowIndex1 = 0;

                                                foreach (DataRow dataRow in dr.Table.Rows)
                                                {
                                                    uint k = (uint)rowIndex1 + 1;
                                                    foreach (DataColumn dc in dr.Table.Columns)
                                                    {
                                                        var value = dataRow[dc];
                                                        if (dc.ToString().Equals("DxColor"))
                                                        {
                                                            this.FillCellColor(wsPart.Worksheet, UInt32.Parse(i.ToString()), k, Convert.ToString(value));
                                                        }
                                                    }

                                                    rowIndex1++;
                                                }

                                                break;

                                            default:
                                                // For example, sheetId 3 takes position 3 of each
                                                // schema row as the cell content.
                                                CreateCell(dr[i].ToString(), dr[sheetId].ToString(), ref writer, 3);

                                                break;
                                        }
                                    }

                                    writer.WriteEndElement();
                                }

                                writer.WriteEndElement();
                                writer.WriteEndElement();
                            }

                            spreadsheet.Close();
                        }
                    }

                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Returns a detached AutoFilter over the range in Reference. Its one filter keeps rows
        /// whose first column in the range equals "1". The caller must add it to a worksheet;
        /// nothing is attached here.
        /// </summary>
        public AutoFilter GenerateAutoFilter(string Reference)
        {
            AutoFilter autoFilter1 = new AutoFilter() { Reference = Reference };

            // ColumnId is zero-based within the filtered range, so 0U is the range's first column,
            // not necessarily sheet column A.
            FilterColumn filterColumn1 = new FilterColumn() { ColumnId = 0U };

            Filters filters1 = new Filters();
            // Filter values are compared as cell text, so only cells showing exactly "1" pass.
            Filter filter1 = new Filter() { Val = "1" };

            filters1.Append(filter1);

            filterColumn1.Append(filters1);

            autoFilter1.Append(filterColumn1);


            return autoFilter1;

        }

        /// <summary>
        /// Sets the width of the column whose Min and Max both equal index, creating that Column
        /// entry when needed. It then saves the worksheet DOM. Exceptions are swallowed, so a
        /// failure leaves the width unset without telling the caller.
        /// </summary>
        public void SetColumnWidth(DocumentFormat.OpenXml.Spreadsheet.Worksheet workSheet, UInt32 index, DoubleValue dwidth)
        {
            try
            {
                // Get the columns collection for the worksheet
                Columns cols = workSheet.GetFirstChild<Columns>();

                if (cols != null)
                {
                    // Only an exact single-column entry matches. A spanning entry such as Min 1,
                    // Max 3 does not match index 2, and a separate entry is appended for it.
                    var t = cols.Elements<DocumentFormat.OpenXml.Spreadsheet.Column>().Where(r => r.Min == index).Where(c => c.Max == index);

                    // Column already exists, so just set its width
                    if (t.Count() > 0)
                    {
                        DocumentFormat.OpenXml.Spreadsheet.Column colfound = t.First();
                        colfound.Width = dwidth;
                    }
                    // Column doesn't already exist, so have to create a new one
                    else
                    {
                        // Now we append the columns into the columns collection
                        DocumentFormat.OpenXml.Spreadsheet.Column newcol = new DocumentFormat.OpenXml.Spreadsheet.Column() { Min = index, Max = index, Width = dwidth, CustomWidth = true, BestFit = true };
                        // Entries appended to an existing Columns list also carry BestFit; the
                        // first entry created below does not.
                        cols.Append(newcol);
                    }
                }
                else
                {
                    // First, create a new Columns object
                    cols = new Columns();
                    DocumentFormat.OpenXml.Spreadsheet.Column newcol = new DocumentFormat.OpenXml.Spreadsheet.Column() { Min = index, Max = index, Width = dwidth, CustomWidth = true };
                    // The new Columns element is placed after SheetFormatProperties. When the
                    // worksheet has none, InsertAfter with a null reference puts it first among
                    // the worksheet's children.
                    cols.Append(newcol);

                    // Now put the Columns collection into the worksheet
                    workSheet.InsertAfter(cols, workSheet.GetFirstChild<SheetFormatProperties>());
                }
            }
            catch (Exception ex)
            {
            }
            finally
            {
                // Runs even after a swallowed exception, so the worksheet DOM is saved in every
                // case.
                workSheet.Save();
            }
        }

        /// <summary>
        /// Maps a zero-based index to a column name of one or two letters. 0 gives "A" and 25 gives
        /// "Z". Past that, the first letter comes from index / 26 − 1 and the second from index %
        /// 26: 27 gives "AB", and 52 gives "BA" ((2 − 1) → B, 0 → A). The two-letter form covers
        /// indexes up to 701, which gives "ZZ".
        /// </summary>
        private string GetColumnName(int index)
        {
            string result = "";
            try
            {
                if (index < 26)
                {
                    return ((char)('A' + index)).ToString();
                }

                char firstChar = (char)('A' + (index / 26 - 1));
                char secondChar = (char)('A' + (index % 26));

                result = $"{firstChar}{secondChar}";
            }
            catch (Exception ex)
            {
            }

            return (result);
        }

        /// <summary>
        /// For indexes below 26, adds the index to 65, the code of 'A', so 0 gives "A" and 25 gives
        /// "Z".
        /// </summary>
        private string GetColumnName1(int index)
        {
            string outputValue = "";
            const int culture = 65;
            try
            {
                if (index < 26)
                {
                    return ((char)(culture + index)).ToString();
                }

                char firstChar = (char)(culture + index);
                outputValue = firstChar.ToString();
            }
            catch (Exception ex)
            {
            }

            return (outputValue);
        }

        /// <summary>
        /// Finds the most recently written file anywhere under directory. Each subdirectory
        /// contributes its own newest file, found recursively, and those are merged with the
        /// top-level files and sorted by LastWriteTime, descending. Subdirectories without files
        /// contribute null, which sorts as DateTime.MinValue. A tree with no files at all returns
        /// null. GetFiles and GetDirectories throw for a missing or inaccessible directory.
        /// </summary>
        public FileInfo GetNewestFile(DirectoryInfo directory) =>
            directory.GetFiles()
                 .Union(directory.GetDirectories().Select(d => GetNewestFile(d)))
                 .OrderByDescending(f => (f == null ? DateTime.MinValue : f.LastWriteTime))
                 .FirstOrDefault();
    }
}
