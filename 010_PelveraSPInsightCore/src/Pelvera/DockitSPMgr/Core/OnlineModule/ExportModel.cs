/*
 * Writes report data into a spreadsheet file with the Open XML SDK. WriteInfoDeatils creates the
 * workbook with one sheet and a stylesheet, then writes a block of key/value rows. CreateTable
 * reopens that sheet, keeps its rows and adds a header and data rows from row 14. UpdateWorksheet
 * adds a further sheet with a table from row 4, and exportwithLogo places a picture on the first
 * worksheet part. All methods share the file at filepath. headerColor and rowColor are read only
 * when the stylesheet is built, so they must be set before WriteInfoDeatils, and every StyleIndex
 * written here indexes the cell formats built in CreateStylesheet.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.IO;
using System.Data.SqlClient;
using System.Threading;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

namespace Pelvera.DockitSPMgr.Core.OnlineModule
{
    /// <summary>
    /// Holds the target path, the values handed to the constructor and the two colour names that
    /// shape the stylesheet. Each writing method opens the file at filepath itself and disposes it
    /// before returning, so no package stays open between calls.
    /// </summary>
    class ExportModel
    {
        CancellationTokenSource cancelTokenSource;
        /// <summary>
        /// Every method works on this one path. WriteInfoDeatils creates the package here and the
        /// others open it for editing, so the file must exist before they run.
        /// </summary>
        string filepath;
        /// <summary>
        /// Set by the constructor. CreateTable and UpdateWorksheet read from the reader handed to
        /// them as an argument and close that reader when they finish.
        /// </summary>
        public DataTableReader reportreader;
        public int scope;
        int jobid;
        public int exportType;
        public bool nodeHasChildren;
        public bool isContainer;
        public int uniqueId;
        /// <summary>
        /// A colour name that CreateStylesheet matches exactly and case-sensitively to colour fill
        /// 2, the background of style 1 table header cells. Null gives 00B0E0E6 and an unmatched
        /// name gives 00FFFFFF. It only takes effect if it is set before WriteInfoDeatils builds
        /// the stylesheet.
        /// </summary>
        public string headerColor;
        /// <summary>
        /// Matched the same way as headerColor, but colours fill 3. That fill is used by style 2,
        /// the info-block keys and column A of the table written by CreateTable. It too must be set
        /// before WriteInfoDeatils runs.
        /// </summary>
        public string rowColor;

        /// <summary>
        /// Only stores the arguments: nothing is opened or checked here. isContainer, uniqueId,
        /// headerColor and rowColor keep their defaults (false, 0, null, null) until the caller
        /// assigns them.
        /// </summary>
        public ExportModel(string _filePath, int _scope, int _jobId, int _exportType, DataTableReader _reader,bool _nodeHasChildren)
        {
            this.filepath = _filePath;
            this.scope = _scope;
            this.jobid = _jobId;
            this.exportType = _exportType;
            this.nodeHasChildren = _nodeHasChildren;
            this.reportreader = _reader;
        }
        public void WriteInfoDeatils(Dictionary<string, string> dictionary, string worksheetName)
        {
            // SpreadsheetDocument.Create starts a new package at filepath, so this method has to
            // run first. CreateTable, UpdateWorksheet and exportwithLogo all open the file that it
            // makes.
            using (SpreadsheetDocument spreadSheetDocument = SpreadsheetDocument.Create(this.filepath, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
            {
                // Any exception is logged with its message only and is not rethrown. The using
                // block still disposes the package, so a failure part-way returns normally to the
                // caller.
                try
                {
                    // The workbook part and its Workbook root must exist before the worksheet part
                    // is added under it and before the Sheets list is appended to the root.
                    WorkbookPart workbookPart = spreadSheetDocument.AddWorkbookPart();
                    workbookPart.Workbook = new DocumentFormat.OpenXml.Spreadsheet.Workbook();

                    WorksheetPart worksheetPart = workbookPart.AddNewPart<WorksheetPart>();

                    Sheets sheets = spreadSheetDocument.WorkbookPart.Workbook.AppendChild<Sheets>(new Sheets());
                    // The Sheet entry links the visible sheet name to the worksheet part through
                    // the part's relationship id. SheetId 1 is this first sheet, and
                    // UpdateWorksheet later adds sheets with ids chosen by its caller.
                    Sheet sheet = new Sheet() { Id = spreadSheetDocument.WorkbookPart.GetIdOfPart(worksheetPart), SheetId = 1, Name = worksheetName };
                    sheets.Append(sheet);
                    // The stylesheet is built once, here, from headerColor and rowColor as they
                    // are at this call. CreateTable and UpdateWorksheet reuse this file and so
                    // share these styles: their StyleIndex values point into this same list.
                    var stylesPart = spreadSheetDocument.WorkbookPart.AddNewPart<WorkbookStylesPart>();
                    stylesPart.Stylesheet = CreateStylesheet();
                    stylesPart.Stylesheet.Save();
                    // OpenXmlWriter streams elements straight into the worksheet part instead of
                    // building a tree. Each WriteStartElement must be matched by a WriteEndElement
                    // in nesting order: a Row ends before the next Row starts, and SheetData ends
                    // after the last row.
                    OpenXmlWriter oxw = OpenXmlWriter.Create(worksheetPart);
                    oxw.WriteStartElement(new Worksheet());
                    oxw.WriteStartElement(new SheetData());
                    string cellValue = "";
                    double d;
                    // ColumnAlphabets is sized by the number of dictionary entries, but never
                    // below three, because the "Info" title uses index 2.
                    int columnCount = Math.Max(dictionary.Count, 3);
                    string[] ColumnAlphabets = new string[columnCount];
                    for (int j = 0; j < columnCount; j++)
                    {
                        ColumnAlphabets[j] = GetExcelColumnName(j);
                    }

                    // Rows 1 and 2 are not written. exportwithLogo anchors its picture over column
                    // A of those two rows (zero-based markers 0 to 1), so the picture and the
                    // cells do not overlap.
                    oxw.WriteStartElement(new Row() { RowIndex = 3 });


                    cellValue = "Info";
                    // Style 4 is the fifth cell format, font 4 (bold, 16pt) with no border. The
                    // reference C3 has to match the RowIndex 3 of the row just opened.
                    CreateTextCell(ColumnAlphabets[2] + "3", cellValue, ref oxw, 4);

                    oxw.WriteEndElement();
                    // Entries start at row 5, leaving row 4 empty, and take one row each in the
                    // dictionary's enumeration order. With three entries they fill rows 5, 6 and
                    // 7. CreateTable starts at row 14, so at most nine entries (rows 5 to 13) fit
                    // above its table.
                    int i = 5;
                    string value;
                    foreach (KeyValuePair<string, string> entry in dictionary)
                    {

                        // RowIndex is 1-based and must rise from row to row. The cell references
                        // built below use the same i, so each cell lies in its own row.
                        oxw.WriteStartElement(new Row() { RowIndex = ((uint)(i)) });
                        value = "";
                        cellValue = entry.Key.ToString();

                        // A null value makes ToString throw here. The catch below then logs it,
                        // and no later entries are written.
                        value = entry.Value.ToString();
                        // format header cells using the defined custom style
                        CreateTextCell(ColumnAlphabets[0] + i.ToString(), cellValue, ref oxw, 2);
                        // double.TryParse uses the current culture, so whether a value like "1,5"
                        // counts as a number depends on the machine's regional settings. Parsed
                        // values are written again with the invariant culture, as the file format
                        // requires.
                        if (double.TryParse(value, out d))
                        {
                            value = d.ToString(System.Globalization.CultureInfo.InvariantCulture);
                            // Style 3 is cell format 3, thin left, right and bottom borders. The
                            // value passed is the invariant form, so 1234.5 is always written with
                            // a dot whatever the culture was.
                            CreateNumericCell(ColumnAlphabets[1] + i.ToString(), value, ref oxw, 3);
                        }
                        else
                        {
                            // Text that did not parse as a number, including an empty string, is
                            // written as a string cell with the same style as a number.
                            CreateTextCell(ColumnAlphabets[1] + i.ToString(), value, ref oxw, 3);
                        }
                        oxw.WriteEndElement(); // end of row element
                        i++;
                    }
                    oxw.WriteEndElement(); // end of SheetData element
                    // Closing the writer finishes the worksheet part's stream. The workbook is
                    // then saved so that the Sheets entry added above is written to the package.
                    oxw.Close();

                    spreadSheetDocument.WorkbookPart.Workbook.Save();
                    spreadSheetDocument.Close();
                }
                catch (Exception ex)
                {
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ExportModel", "WriteInfoDeatils", ex.Message);
                }
            }

        }

        /// <summary>
        /// Writes one cell whose text is stored in the cell itself as a plain string, so no
        /// shared-string part is needed. The reference, such as "A5", must fall in the row that the
        /// writer has open, and styleInd picks an entry of the cell formats from CreateStylesheet.
        /// </summary>
        private static void CreateTextCell(string header, string cellValue, ref OpenXmlWriter oxw, int styleInd)
        {
            OpenXmlWriter oxw1 = oxw;
            Cell cell = new Cell();
            cell.CellValue = new CellValue(cellValue);
            cell.CellReference = header;
            cell.DataType = CellValues.String;
            cell.StyleIndex = ((uint)(styleInd));
            // add cell as the child of the current row
            oxw1.WriteElement(cell);
        }

        /// <summary>
        /// A Number cell's value is read in invariant form, with a dot as the decimal separator.
        /// The callers convert with CultureInfo.InvariantCulture before they call this.
        /// </summary>
        private static void CreateNumericCell(string header, string cellValue, ref OpenXmlWriter oxw, int styleInd)
        {
            OpenXmlWriter oxw1 = oxw;
            Cell cell = new Cell();
            cell.CellValue = new CellValue(cellValue);
            cell.CellReference = header;
            cell.DataType = CellValues.Number;
            cell.StyleIndex = ((uint)(styleInd));
            // add cell as the child of the current row
            oxw1.WriteElement(cell);
        }

        /// <summary>
        /// Marks the cell as a Date type, whose value SpreadsheetML reads as ISO 8601 date-time
        /// text. The string is written exactly as given and is not converted here.
        /// </summary>
        private static void CreateDateCell(string header, string cellValue, ref OpenXmlWriter oxw, int styleInd)
        {
            OpenXmlWriter oxw1 = oxw;
            Cell cell = new Cell();
            cell.CellValue = new CellValue(cellValue);
            cell.CellReference = header;
            cell.DataType = CellValues.Date;
            cell.StyleIndex = ((uint)(styleInd));
            // add cell as the child of the current row
            oxw1.WriteElement(cell);
        }
        /// <summary>
        /// SpreadsheetML stores a boolean cell's value as 1 or 0. The string is written as given,
        /// so the caller supplies that form.
        /// </summary>
        private static void CreateBooleanCell(string header, string cellValue, ref OpenXmlWriter oxw, int styleInd)
        {
            OpenXmlWriter oxw1 = oxw;
            Cell cell = new Cell();
            cell.CellValue = new CellValue(cellValue);
            cell.CellReference = header;
            cell.DataType = CellValues.Boolean;
            cell.StyleIndex = ((uint)(styleInd));
            // add cell as the child of the current row
            oxw1.WriteElement(cell);
        }

        /// <summary>
        /// Finds the Sheet entry whose name equals sheetName (an ordinal, case-sensitive
        /// comparison) and resolves its relationship id to the part. First() throws
        /// InvalidOperationException when no sheet has that name, and CreateTable's catch logs it.
        /// </summary>
        public WorksheetPart GetWorkSheetPart(WorkbookPart workbookPart, string sheetName)
        {
            string relId = workbookPart.Workbook.Descendants<Sheet>().Where(s => s.Name.Value.Equals(sheetName)).First().Id;
            return (WorksheetPart)workbookPart.GetPartById(relId);
        }

        /// <summary>
        /// Adds a table to a sheet that WriteInfoDeatils has already written, keeping that sheet's
        /// existing rows above it. Column names go in row 14 and records from row 15, one row per
        /// record in reader order.
        /// </summary>
        public void CreateTable(string worksheetName, DataTableReader dataReader)
        {


            // The file is opened for editing, so both the file and the named sheet must already
            // exist.
            using (SpreadsheetDocument spreadSheetDocument = SpreadsheetDocument.Open(this.filepath, true))
            {
                try
                {

                    WorksheetPart worksheetPart1 = GetWorkSheetPart(spreadSheetDocument.WorkbookPart, worksheetName);
                    // Rows already in the sheet, which WriteInfoDeatils wrote, are read before the
                    // writer replaces the part content, and are written back first.
                    List<Row> existingRows = new List<Row>();
                    using (OpenXmlReader oxr = OpenXmlReader.Create(worksheetPart1))
                    {
                        // The first Read moves onto the root element. LoadCurrentElement returns
                        // the whole Row and already moves the reader past it, so Read is called
                        // only in the other branch. Calling it after a load as well would skip the
                        // element that follows.
                        oxr.Read();
                        while (!oxr.EOF)
                        {
                            if (oxr.ElementType == typeof(Row) && oxr.IsStartElement)
                            {
                                existingRows.Add((Row)oxr.LoadCurrentElement());
                            }
                            else
                            {
                                oxr.Read();
                            }
                        }
                    }
                    // Creating a writer on the part starts its content afresh, so from here on
                    // only what is written below ends up in the sheet.
                    OpenXmlWriter oxw = OpenXmlWriter.Create(worksheetPart1);
                    oxw.WriteStartElement(new Worksheet());
                    oxw.WriteStartElement(new SheetData());
                    // The kept rows are written before the table so that row indexes stay in
                    // ascending order. This holds while the info block ends by row 13.
                    foreach (Row existingRow in existingRows)
                    {
                        oxw.WriteElement(existingRow);
                    }

                    string cellValue = "";

                    // Column letters follow the reader's field count: field 0 gets A, field 1 gets
                    // B, and field 26 gets AA.
                    int columnCount = dataReader.FieldCount;
                    bool[] cellType = new bool[columnCount];
                    string[] ColumnAlphabets = new string[columnCount];
                    for (int j = 0; j < columnCount; j++)
                    {
                        ColumnAlphabets[j] = GetExcelColumnName(j);
                    }

                    // The row number doubles as a flag. rowcount is 14 only before the first
                    // record, so the header row is written once, inside the loop, just before that
                    // record. A reader with no rows therefore produces no header row either.
                    uint rowcount = 14;
                    while (dataReader.Read())
                    {
                        if (rowcount == 14)
                        {
                            oxw.WriteStartElement(new Row() { RowIndex = rowcount });
                            for (int j = 0; j <= dataReader.FieldCount - 1; j++)
                            {
                                string str_datatype = dataReader.GetDataTypeName(j);
                                // Header cells use style 1, which is the bold font, fill 2 from
                                // headerColor and a thin border on all four sides.
                                CreateTextCell(ColumnAlphabets[j] + rowcount.ToString(), dataReader.GetName(j), ref oxw, 1);
                                cellType[j] = (((dataReader.GetDataTypeName(j).Contains("decimal")) || (dataReader.GetDataTypeName(j).Contains("int")) || (dataReader.GetDataTypeName(j).Contains("double"))));

                            }
                            rowcount = rowcount + 1;
                            oxw.WriteEndElement(); // end of row element
                        }
                        double number = 0;
                        long x = 0;
                        DateTime dt = Convert.ToDateTime("01/01/0001 00:00:00");

                        // After the header, rowcount is already 15 within the same pass, so the
                        // first record lands in row 15 and each later record one row below the one
                        // before.
                        if (rowcount > 14)
                        {
                            oxw.WriteStartElement(new Row() { RowIndex = rowcount });
                            for (int i = 0; i < columnCount; i++)
                            {
                                // Every field becomes text first. DBNull gives an empty string,
                                // which fails both parses and becomes an empty text cell. DateTime
                                // and Boolean values become culture-formatted text cells.
                                cellValue = dataReader.GetValue(i).ToString();
                                number = 0;



                                // Column A gets style 2 (fill 3 from rowColor, right and bottom
                                // border) and column B gets style 3 (left, right and bottom
                                // border), the same as the key and value cells of the info block.
                                // All other columns use the plain style 0.
                                int styleind = 0;
                                if (ColumnAlphabets[i] == "A")
                                {
                                    styleind = 2;
                                }
                                else if (ColumnAlphabets[i] == "B")
                                {
                                    styleind = 3;
                                }

                                // double.TryParse follows the current culture, as in the info
                                // block. In a dot-decimal culture a decimal field printed as
                                // 1234.50 parses to 1234.5, and a code such as 007 also parses and
                                // becomes the number 7.
                                if ((double.TryParse(cellValue, out number)) || Int64.TryParse(cellValue, out x))
                                {

                                    cellValue = number.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                    // The invariant text is written as a Number cell, for example
                                    // 1234.5. It lands in the same column letter and row as it
                                    // would as text.
                                    CreateNumericCell(ColumnAlphabets[i] + rowcount.ToString(), cellValue, ref oxw, styleind);
                                }
                                else
                                {
                                    CreateTextCell(ColumnAlphabets[i] + rowcount.ToString(), cellValue, ref oxw, styleind);

                                }

                            }

                            rowcount = rowcount + 1;
                            oxw.WriteEndElement(); // end of row element
                        }
                    }
                    oxw.WriteEndElement(); // end of SheetData element
                    // The two end calls close SheetData and then the Worksheet root, in the
                    // reverse of the order they were opened.
                    oxw.WriteEndElement(); // end of Sheet element
                    oxw.Close();
                    // The caller's reader is closed here. If an exception jumps to the catch, this
                    // line is skipped and the reader stays open.
                    dataReader.Close();
                    spreadSheetDocument.WorkbookPart.Workbook.Save();
                    spreadSheetDocument.Close();
                }
                catch (Exception ex)
                {

                    // Only the message is logged and the method returns normally. The using block
                    // still disposes the package.
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ExportModel", "CreateTable", ex.Message);
                }
            }



        }

        /// <summary>
        /// Adds a new sheet to the existing workbook and writes the reader's result set into it:
        /// column names in row 4 and records from row 5, all with the default style 0. SheetId and
        /// worksheetName are used as given, with no check against the sheets already present.
        /// </summary>
        public void UpdateWorksheet(string worksheetName, int SheetId, SqlDataReader dataReader)
        {
            using (SpreadsheetDocument spreadSheetDocument = SpreadsheetDocument.Open(this.filepath, true))
            {
                try
                {
                    // The worksheet part is created first so that its relationship id can be put
                    // on the new Sheet entry, which links the visible name to the part.
                    WorksheetPart worksheetPart1 = spreadSheetDocument.WorkbookPart.AddNewPart<WorksheetPart>();
                    Sheets sheets = spreadSheetDocument.WorkbookPart.Workbook.Sheets;
                    // The cast turns a negative SheetId into a large unsigned value. The id is
                    // used as given.
                    Sheet sheet = new Sheet() { Id = spreadSheetDocument.WorkbookPart.GetIdOfPart(worksheetPart1), SheetId = ((uint)SheetId), Name = worksheetName };
                    sheets.Append(sheet);
                    OpenXmlWriter oxw = OpenXmlWriter.Create(worksheetPart1);
                    oxw.WriteStartElement(new Worksheet());
                    oxw.WriteStartElement(new SheetData());
                    string cellValue = "";

                    int columnCount = dataReader.FieldCount;
                    string[] ColumnAlphabets = new string[columnCount];
                    for (int j = 0; j < columnCount; j++)
                    {
                        ColumnAlphabets[j] = GetExcelColumnName(j);
                    }

                    // As in CreateTable, rowcount 4 means no record has been written yet. The
                    // header goes out just before the first record, so an empty reader leaves a
                    // sheet with no rows.
                    uint rowcount = 4;
                    while (dataReader.Read())
                    {
                        if (rowcount == 4)
                        {
                            oxw.WriteStartElement(new Row() { RowIndex = rowcount });
                            for (int j = 0; j <= dataReader.FieldCount - 1; j++)
                            {
                                CreateTextCell(ColumnAlphabets[j] + rowcount.ToString(), dataReader.GetName(j), ref oxw, 1);
                            }
                            rowcount = rowcount + 1;
                            oxw.WriteEndElement();
                        }



                        double number = 0;
                        long x = 0;
                        DateTime dt = Convert.ToDateTime("01/01/0001 00:00:00");
                        // On the first pass rowcount has just become 5, so that same record is
                        // written at row 5 right after the header.
                        if (rowcount >= 5)
                        {
                            oxw.WriteStartElement(new Row() { RowIndex = rowcount });
                            for (int i = 0; i < columnCount; i++)
                            {
                                cellValue = dataReader.GetValue(i).ToString();

                                number = 0;
                                // Uses the same culture-dependent number test as CreateTable.
                                // Values that match are written in invariant form as Number cells,
                                // and the rest as text, all with style 0.
                                if ((double.TryParse(cellValue, out number)) || Int64.TryParse(cellValue, out x))
                                {

                                    cellValue = number.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                    CreateNumericCell(ColumnAlphabets[i] + rowcount.ToString(), cellValue, ref oxw, 0);
                                }
                                else
                                {
                                    CreateTextCell(ColumnAlphabets[i] + rowcount.ToString(), cellValue, ref oxw, 0);
                                }

                            }

                            rowcount = rowcount + 1;
                            oxw.WriteEndElement();
                        }
                    }
                    oxw.WriteEndElement();
                    oxw.Close();
                    // The caller's reader is closed once the last record has been written.
                    dataReader.Close();
                    // Saving the workbook writes the Sheets list, which now includes the new
                    // entry.
                    spreadSheetDocument.WorkbookPart.Workbook.Save();
                    spreadSheetDocument.Close();
                }
                catch (Exception ex)
                {
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ExportModel", "UpdateWorksheet", ex.Message);
                }
            }
        }

        /// <summary>
        /// Decodes a Base64 string into a new in-memory stream positioned at its start.
        /// Convert.FromBase64String throws FormatException when the input is not valid Base64.
        /// </summary>
        private System.IO.Stream GenerateStreamFromString(string s)
        {
            return new MemoryStream(Convert.FromBase64String(s));
        }

        /// <summary>
        /// Loads an image from a fixed local path, saves it again as PNG, passes it through Base64
        /// into a stream and inserts it as a picture on the existing file's first worksheet part.
        /// There is no try/catch, so a missing image or workbook file throws to the caller, unlike
        /// the other writers in this class.
        /// </summary>
        public void exportwithLogo()
        {

            string path = "C:\\GenC2\\GenC2.Client\\Core\\Images\\pelvera_logo.png";
            // The Bitmap constructor throws when the file at this path cannot be read as an image.
            using (System.Drawing.Bitmap bitmap = new System.Drawing.Bitmap(path))
            {
                using (MemoryStream m = new MemoryStream())
                {
                    bitmap.Save(m, System.Drawing.Imaging.ImageFormat.Png);
                    byte[] result = m.ToArray();
                    string imagestring = Convert.ToBase64String(result);
                    // The bytes go to Base64 and straight back, so sm holds the same PNG bytes as
                    // result.
                    System.IO.Stream sm = GenerateStreamFromString(imagestring);
                    using (SpreadsheetDocument document = SpreadsheetDocument.Open(this.filepath, true))
                    {
                        WorkbookPart workbookPart = document.WorkbookPart;
                        // Takes the first worksheet part that the package enumerates, not a sheet
                        // chosen by name. In a file written only by WriteInfoDeatils this is its
                        // only sheet.
                        WorksheetPart worksheet = workbookPart.WorksheetParts.First();
                        // The anchor arguments are zero-based, from row 0, column 0 to row 1,
                        // column 0. That covers column A of rows 1 and 2, adjusted by the offsets
                        // set in CreateDrawingsPart.
                        InsertImage(worksheet, 0, 0, 1, 0, sm);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Hooks a drawing into the worksheet and stores the image. The Drawing element's id, rId2,
        /// must equal the relationship id given to the new DrawingsPart. The ImagePart's id, rId1,
        /// must equal the Blip Embed value set in CreateDrawingsPart. All three are fixed strings,
        /// so each must be free in its part.
        /// </summary>
        private static void InsertImage(WorksheetPart worksheet, int rowTopleft, int columnTopLeft, int rowBottomRight, int columnBottomRight, System.IO.Stream imagepath)
        {
            Drawing drawing = new Drawing();
            drawing.Id = "rId2";

            // In the worksheet schema the drawing element follows sheetData. Appending places it
            // after SheetData, the only child that the writers in this class produce.
            worksheet.Worksheet.Append(drawing);
            DrawingsPart drawingsPart = worksheet.AddNewPart<DrawingsPart>("rId2");
            CreateDrawingsPart(drawingsPart, rowTopleft, columnTopLeft, rowBottomRight, columnBottomRight);
            ImagePart imagePart = drawingsPart.AddNewPart<ImagePart>("image/jpeg", "rId1");
            // FeedData copies the stream into the part from its current position, which is the
            // start for a stream made by GenerateStreamFromString.
            imagePart.FeedData(imagepath);
        }

        /// <summary>
        /// Builds the drawing XML: one two-cell anchor holding a picture that points at
        /// relationship rId1. Its from and to markers give zero-based column and row numbers plus
        /// offsets in EMUs, 12700 per point. EditAs oneCell asks a spreadsheet app to move the
        /// picture with its top-left cell but not resize it with the cells.
        /// </summary>
        private static void CreateDrawingsPart(DrawingsPart drawingsPart, int rowTopleft, int columnTopLeft, int rowBottomRight, int columnBottomRight)
        {
            DocumentFormat.OpenXml.Drawing.Spreadsheet.WorksheetDrawing worksheetDrawing = new DocumentFormat.OpenXml.Drawing.Spreadsheet.WorksheetDrawing();
            // Declaring the xdr and a prefixes on the root lets every child element share them.
            worksheetDrawing.AddNamespaceDeclaration("xdr", "http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing");
            worksheetDrawing.AddNamespaceDeclaration("a", "http://schemas.openxmlformats.org/drawingml/2006/main");
            DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor twoCellAnchor = new DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor() { EditAs = DocumentFormat.OpenXml.Drawing.Spreadsheet.EditAsValues.OneCell };

            DocumentFormat.OpenXml.Drawing.Spreadsheet.FromMarker fromMarker = new DocumentFormat.OpenXml.Drawing.Spreadsheet.FromMarker();
            DocumentFormat.OpenXml.Drawing.Spreadsheet.ColumnId colid = new DocumentFormat.OpenXml.Drawing.Spreadsheet.ColumnId() { Text = columnTopLeft.ToString() };
            // 38100 EMUs is 3 points (38100 / 12700), so the picture starts that far right of the
            // left edge of column columnTopLeft, level with the top of the row.
            DocumentFormat.OpenXml.Drawing.Spreadsheet.ColumnOffset columnOffset = new DocumentFormat.OpenXml.Drawing.Spreadsheet.ColumnOffset() { Text = "38100" };
            DocumentFormat.OpenXml.Drawing.Spreadsheet.RowId rowId = new DocumentFormat.OpenXml.Drawing.Spreadsheet.RowId() { Text = rowTopleft.ToString() };
            DocumentFormat.OpenXml.Drawing.Spreadsheet.RowOffset rowOffset = new DocumentFormat.OpenXml.Drawing.Spreadsheet.RowOffset() { Text = "0" };
            fromMarker.Append(colid);
            fromMarker.Append(columnOffset);
            fromMarker.Append(rowId);
            fromMarker.Append(rowOffset);
            DocumentFormat.OpenXml.Drawing.Spreadsheet.ToMarker toMarker = new DocumentFormat.OpenXml.Drawing.Spreadsheet.ToMarker();
            DocumentFormat.OpenXml.Drawing.Spreadsheet.ColumnId columnId1 = new DocumentFormat.OpenXml.Drawing.Spreadsheet.ColumnId() { Text = columnBottomRight.ToString() };
            // The bottom-right corner sits 542925 EMUs (42.75 points) into column
            // columnBottomRight and, below, 161925 EMUs (12.75 points) into row rowBottomRight.
            DocumentFormat.OpenXml.Drawing.Spreadsheet.ColumnOffset columnOffset1 = new DocumentFormat.OpenXml.Drawing.Spreadsheet.ColumnOffset() { Text = "542925" };

            DocumentFormat.OpenXml.Drawing.Spreadsheet.RowId rowid1 = new DocumentFormat.OpenXml.Drawing.Spreadsheet.RowId() { Text = rowBottomRight.ToString() };
            DocumentFormat.OpenXml.Drawing.Spreadsheet.RowOffset rowoffset1 = new DocumentFormat.OpenXml.Drawing.Spreadsheet.RowOffset() { Text = "161925" };
            toMarker.Append(columnId1);
            toMarker.Append(columnOffset1);
            toMarker.Append(rowid1);
            toMarker.Append(rowoffset1);

            DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture picture = new DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture();

            DocumentFormat.OpenXml.Drawing.Spreadsheet.NonVisualPictureProperties nonVisualPictureProperties = new DocumentFormat.OpenXml.Drawing.Spreadsheet.NonVisualPictureProperties();
            // Id 2 is this picture's object id within the drawing part. The name is what a
            // spreadsheet app shows for the shape.
            DocumentFormat.OpenXml.Drawing.Spreadsheet.NonVisualDrawingProperties nonVisualDrawingProperties = new DocumentFormat.OpenXml.Drawing.Spreadsheet.NonVisualDrawingProperties() { Id = 2U, Name = "Pelvera_logo" };
            DocumentFormat.OpenXml.Drawing.Spreadsheet.NonVisualPictureDrawingProperties nonVisualPictureDrawingProperties = new DocumentFormat.OpenXml.Drawing.Spreadsheet.NonVisualPictureDrawingProperties();
            // NoChangeAspect keeps the width-to-height ratio fixed when a user resizes the
            // picture.
            DocumentFormat.OpenXml.Drawing.PictureLocks pictureLocks = new DocumentFormat.OpenXml.Drawing.PictureLocks() { NoChangeAspect = true };

            nonVisualPictureDrawingProperties.Append(pictureLocks);

            nonVisualPictureProperties.Append(nonVisualDrawingProperties);
            nonVisualPictureProperties.Append(nonVisualPictureDrawingProperties);

            DocumentFormat.OpenXml.Drawing.Spreadsheet.BlipFill blipFill = new DocumentFormat.OpenXml.Drawing.Spreadsheet.BlipFill();

            // Embed rId1 is the relationship id that InsertImage gives the ImagePart. The picture
            // finds its data only while the two match.
            DocumentFormat.OpenXml.Drawing.Blip blip = new DocumentFormat.OpenXml.Drawing.Blip() { Embed = "rId1", CompressionState = DocumentFormat.OpenXml.Drawing.BlipCompressionValues.Print };
            blip.AddNamespaceDeclaration("r", "http://schemas.openxmlformats.org/officeDocument/2006/relationships");

            DocumentFormat.OpenXml.Drawing.BlipExtensionList blipExtensionList = new DocumentFormat.OpenXml.Drawing.BlipExtensionList();

            // This extension entry carries the 2010 drawing flag useLocalDpi set to false, in the
            // a14 namespace declared below it.
            DocumentFormat.OpenXml.Drawing.BlipExtension blipExtension = new DocumentFormat.OpenXml.Drawing.BlipExtension() { Uri = "{28A0092B-C50C-407E-A947-70E740481C1C}" };

            DocumentFormat.OpenXml.Office2010.Drawing.UseLocalDpi useLocalDpi = new DocumentFormat.OpenXml.Office2010.Drawing.UseLocalDpi() { Val = false };
            useLocalDpi.AddNamespaceDeclaration("a14", "http://schemas.microsoft.com/office/drawing/2010/main");

            blipExtension.Append(useLocalDpi);

            blipExtensionList.Append(blipExtension);

            blip.Append(blipExtensionList);

            // Stretch with an empty FillRectangle stretches the image over the whole picture
            // frame.
            DocumentFormat.OpenXml.Drawing.Stretch stretch = new DocumentFormat.OpenXml.Drawing.Stretch();
            DocumentFormat.OpenXml.Drawing.FillRectangle fillRectangle = new DocumentFormat.OpenXml.Drawing.FillRectangle();

            stretch.Append(fillRectangle);

            blipFill.Append(blip);
            blipFill.Append(stretch);

            DocumentFormat.OpenXml.Drawing.Spreadsheet.ShapeProperties shapeProperties = new DocumentFormat.OpenXml.Drawing.Spreadsheet.ShapeProperties();

            DocumentFormat.OpenXml.Drawing.Transform2D transform2D = new DocumentFormat.OpenXml.Drawing.Transform2D();
            // Offset and extents are in EMUs. The offset is 99 by 60 points and the size 2943225
            // by 2257425, which is 231.75 by 177.75 points.
            DocumentFormat.OpenXml.Drawing.Offset offset = new DocumentFormat.OpenXml.Drawing.Offset() { X = 1257300L, Y = 762000L };
            DocumentFormat.OpenXml.Drawing.Extents extents1 = new DocumentFormat.OpenXml.Drawing.Extents() { Cx = 2943225L, Cy = 2257425L };

            transform2D.Append(offset);
            transform2D.Append(extents1);

            DocumentFormat.OpenXml.Drawing.PresetGeometry presetGeometry = new DocumentFormat.OpenXml.Drawing.PresetGeometry() { Preset = DocumentFormat.OpenXml.Drawing.ShapeTypeValues.Rectangle };
            DocumentFormat.OpenXml.Drawing.AdjustValueList adjustValueList = new DocumentFormat.OpenXml.Drawing.AdjustValueList();

            presetGeometry.Append(adjustValueList);

            shapeProperties.Append(transform2D);
            shapeProperties.Append(presetGeometry);

            picture.Append(nonVisualPictureProperties);
            picture.Append(blipFill);
            picture.Append(shapeProperties);

            // ClientData goes last in the anchor, after the picture, following the anchor's schema
            // order. It is written empty.
            DocumentFormat.OpenXml.Drawing.Spreadsheet.ClientData clientData = new DocumentFormat.OpenXml.Drawing.Spreadsheet.ClientData();

            twoCellAnchor.Append(fromMarker);
            twoCellAnchor.Append(toMarker);
            twoCellAnchor.Append(picture);
            twoCellAnchor.Append(clientData);

            worksheetDrawing.Append(twoCellAnchor);
            drawingsPart.WorksheetDrawing = worksheetDrawing;

        }
        
        /// <summary>
        /// Maps a zero-based column index to its letter name; 0 to 25 give A to Z. From 26 on, the
        /// first letter is 'A' + n/26 - 1 and the second 'A' + n%26. So 26 gives AA, 51 gives AZ
        /// (first 1 - 1 = 0, second 25) and 52 gives BA. The names reach ZZ at 701 and never exceed
        /// two letters. If anything throws, it is logged and the empty name is returned.
        /// </summary>
        private string GetExcelColumnName(int columnNumber)
        {
            string name = "";
            try
            {

                if (columnNumber < 26)
                {
                    return ((char)('A' + columnNumber)).ToString();
                }
                char firstChar = (char)('A' + columnNumber / 26 - 1);
                char secondChar = (char)('A' + columnNumber % 26);
                name = String.Format("{0}{1}", firstChar, secondChar);
            }
            catch (Exception ex)
            {

                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ExportModel", "GetExcelColumnName", ex.Message);

            }
            return name;
        }

        /// <summary>
        /// Builds the stylesheet that every StyleIndex in this class refers to. A cell's StyleIndex
        /// picks an entry of CellFormats, and that entry's FontId, FillId and BorderId pick entries
        /// of the lists below by their position in append order. Reordering any Append call
        /// therefore changes how cells that are already written look.
        /// </summary>
        public Stylesheet CreateStylesheet()
        {
            // Marks the x14ac namespace as ignorable, so readers that do not know it can skip its
            // attributes.
            Stylesheet stylesheet = new Stylesheet() { MCAttributes = new MarkupCompatibilityAttributes() { Ignorable = "x14ac" } };
            stylesheet.AddNamespaceDeclaration("mc", "http://schemas.openxmlformats.org/markup-compatibility/2006");
            stylesheet.AddNamespaceDeclaration("x14ac", "http://schemas.microsoft.com/office/spreadsheetml/2009/9/ac");

            // Fonts by position in append order: 0 regular 11pt with theme colour 1, 1 bold, 2
            // bold underlined with an RGB colour, 3 bold with another RGB colour, 4 bold 16pt, 5
            // 20pt, 6 15pt, 7 bold with a third RGB colour. The cell formats below use positions
            // 0, 1 and 4.
            Fonts fonts1 = new Fonts() { Count = 1U, KnownFonts = true };

            Font font1 = new Font();
            FontSize fontSize1 = new FontSize() { Val = 11D };
            Color color1 = new Color() { Theme = 1U };
            FontName fontName1 = new FontName() { Val = "Calibri" };
            FontFamilyNumbering fontFamilyNumbering1 = new FontFamilyNumbering() { Val = 2 };
            FontScheme fontScheme1 = new FontScheme() { Val = FontSchemeValues.Minor };

            Font font2 = new Font(new OpenXmlElement[] { new Bold(), new Color() { Theme = 1U }, new FontName()
            { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 }
        });

            Font font3 = new Font(new OpenXmlElement[] { new Bold(), new Underline(), new Color() { Rgb = "00008B" }, new FontName()
            { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 }
        });



            Font font4 = new Font(new OpenXmlElement[] { new Bold(), new Color() { Rgb = "00FF4500" }, new FontName()
            { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 }
        });

            Font font6 = new Font(new OpenXmlElement[] { new Bold(), new FontName() { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 }, new FontSize() { Val = 16D }
        });

            Font font7 = new Font(new OpenXmlElement[] { new FontName()
            { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 }, new FontSize() { Val = 20D }
        });

            Font font8 = new Font(new OpenXmlElement[] { new FontName() { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 }, new FontSize() { Val = 15D }
        });

            Font font9 = new Font(new OpenXmlElement[] { new Bold(), new Color() { Rgb = "808080" }, new FontName()
            { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 }
        });

            font1.Append(fontSize1);
            font1.Append(color1);
            font1.Append(fontName1);
            font1.Append(fontFamilyNumbering1);
            font1.Append(fontScheme1);

            //Get all the Font objects in set with count.
            fonts1.Append(font1);
            fonts1.Append(font2);
            fonts1.Append(font3);
            fonts1.Append(font4);
            fonts1.Append(font6);
            fonts1.Append(font7);
            fonts1.Append(font8);
            fonts1.Append(font9);

            ///Set of fills.
            Fills fills1 = new Fills() { Count = 5U };



            Fill fill1 = new Fill();
            PatternFill patternFill1 = new PatternFill() { PatternType = PatternValues.None };

            fill1.Append(patternFill1);

            Fill fill2 = new Fill();
            PatternFill patternFill2 = new PatternFill() { PatternType = PatternValues.Gray125 };

            fill2.Append(patternFill2);

            Fill fill3 = new Fill();

            // In a solid pattern the foreground colour is the one painted, so the name lookup
            // below decides what the header cells show.
            PatternFill patternFill3 = new PatternFill() { PatternType = PatternValues.Solid };
            ForegroundColor foregroundColor4 = null;
            // The name is compared exactly and case-sensitively against the chain below. For
            // example, "LightBlue" gives 00ADD8E6, while "lightblue" matches nothing and falls
            // through to the default at the end.
            if (headerColor != null)
            {
                if (headerColor == "WhiteSmoke")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00F5F5F5" };
                }
                else if (headerColor == "Snow")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFFAFA" };
                }
                else if (headerColor == "MistyRose")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFE4E1" };
                }
                else if (headerColor == "Seashell")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFF5EE" };
                }
                else if (headerColor == "Linen")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FAF0E6" };
                }
                else if (headerColor == "AntiqueWhite")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FAEBD7" };
                }
                else if (headerColor == "BlanchedAlmond")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFEBCD" };
                }
                else if (headerColor == "PapayaWhip")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFEFD5" };
                }
                else if (headerColor == "OldLace")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FDF5E6" };
                }
                else if (headerColor == "FloralWhite")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFFAF0" };
                }
                else if (headerColor == "Cornsilk")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFF8DC" };
                }
                else if (headerColor == "LemonChiffon")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFFACD" };
                }
                else if (headerColor == "Beige")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00F5F5DC" };
                }
                else if (headerColor == "LightGoldenrodYellow")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FAFAD2" };
                }
                else if (headerColor == "LightYellow")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFFFE0" };
                }
                else if (headerColor == "Ivory")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFFFF0" };
                }
                else if (headerColor == "MintCream")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00F5FFFA" };
                }
                else if (headerColor == "Azure")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00F0FFFF" };
                }
                else if (headerColor == "LightCyan")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00E0FFFF" };
                }
                else if (headerColor == "AliceBlue")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00F0F8FF" };
                }
                else if (headerColor == "Lavender")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00E6E6FA" };
                }
                else if (headerColor == "GhostWhite")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00F8F8FF" };
                }
                else if (headerColor == "LavenderBlush")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFF0F5" };
                }
                else if (headerColor == "Gainsboro")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00DCDCDC" };
                }
                else if (headerColor == "LightGrey")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00D3D3D3" };
                }
                else if (headerColor == "PeachPuff")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFDAB9" };
                }
                else if (headerColor == "Bisque")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFE4C4" };
                }
                else if (headerColor == "NavajoWhite")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFDEAD" };
                }
                else if (headerColor == "Moccasin")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFE4B5" };
                }
                else if (headerColor == "Wheat")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00F5DEB3" };
                }
                else if (headerColor == "Pink")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFC0CB" };
                }
                else if (headerColor == "LightPink")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFB6C1" };
                }
                else if (headerColor == "Silver")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00C0C0C0" };
                }
                else if (headerColor == "LightGreen")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "0090EE90" };
                }
                else if (headerColor == "PaleGreen")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "0098FB98" };
                }
                else if (headerColor == "Aquamarine")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "007FFFD4" };
                }
                else if (headerColor == "PowderBlue")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00B0E0E6" };
                }
                else if (headerColor == "LightBlue")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00ADD8E6" };
                }
                else if (headerColor == "SkyBlue")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "0087CEEB" };
                }
                else if (headerColor == "LightSkyBlue")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "0087CEFA" };
                }
                else if (headerColor == "LightSteelBlue")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00B0C4DE" };
                }
                else if (headerColor == "HotPink")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FF69B4" };
                }
                else if (headerColor == "RosyBrown")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00BC8F8F" };
                }
                else if (headerColor == "Tomato")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FF6347" };
                }
                else if (headerColor == "SandyBrown")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00F4A460" };
                }
                else if (headerColor == "CornflowerBlue")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "006495ED" };
                }
                else if (headerColor == "Red")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FF0000" };
                }
                else if (headerColor == "OrangeRed")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FF4500" };
                }
                else if (headerColor == "Orange")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFA500" };
                }
                else if (headerColor == "GreenYellow")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00ADFF2F" };
                }
                else if (headerColor == "Blue")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "000000FF" };
                }
                else if (headerColor == "Chocolate")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00D2691E" };
                }
                else if (headerColor == "LightSeaGreen")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "0020B2AA" };
                }
                else if (headerColor == "Olive")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00808000" };
                }
                else if (headerColor == "Green")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00008000" };
                }
                else if (headerColor == "Black")
                {
                    foregroundColor4 = new ForegroundColor() { Rgb = "00000000" };
                }
                else
                {
                    // Any name that is not in the list above gives 00FFFFFF.
                    foregroundColor4 = new ForegroundColor() { Rgb = "00FFFFFF" };
                }
            }
            else
            {
                // With no headerColor set, the fill uses 00B0E0E6, the same value that the
                // PowderBlue branch gives.
                foregroundColor4 = new ForegroundColor() { Rgb = "00B0E0E6" };
            }

            // The background uses indexed colour 64, the system foreground entry.
            BackgroundColor backgroundColor2 = new BackgroundColor() { Indexed = 64U };

            patternFill3.Append(foregroundColor4);
            patternFill3.Append(backgroundColor2);

            fill3.Append(patternFill3);

            Fill fill4 = new Fill();


            PatternFill patternFill4 = new PatternFill() { PatternType = PatternValues.Solid };
            // This starting value is replaced on every path below, so the colour applied always
            // comes from rowColor: its named match, 00FFFFFF for an unknown name, or 00B0E0E6 when
            // rowColor is null.
            ForegroundColor foregroundColor5 = new ForegroundColor() { Rgb = "0000FFFF" };
            if (rowColor != null)
            {
                if (rowColor == "WhiteSmoke")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00F5F5F5" };
                }
                else if (rowColor == "Snow")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFFAFA" };
                }
                else if (rowColor == "MistyRose")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFE4E1" };
                }
                else if (rowColor == "Seashell")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFF5EE" };
                }
                else if (rowColor == "Linen")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FAF0E6" };
                }
                else if (rowColor == "AntiqueWhite")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FAEBD7" };
                }
                else if (rowColor == "BlanchedAlmond")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFEBCD" };
                }
                else if (rowColor == "PapayaWhip")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFEFD5" };
                }
                else if (rowColor == "OldLace")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FDF5E6" };
                }
                else if (rowColor == "FloralWhite")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFFAF0" };
                }
                else if (rowColor == "Cornsilk")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFF8DC" };
                }
                else if (rowColor == "LemonChiffon")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFFACD" };
                }
                else if (rowColor == "Beige")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00F5F5DC" };
                }
                else if (rowColor == "LightGoldenrodYellow")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FAFAD2" };
                }
                else if (rowColor == "LightYellow")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFFFE0" };
                }
                else if (rowColor == "Ivory")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFFFF0" };
                }
                else if (rowColor == "MintCream")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00F5FFFA" };
                }
                else if (rowColor == "Azure")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00F0FFFF" };
                }
                else if (rowColor == "LightCyan")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00E0FFFF" };
                }
                else if (rowColor == "AliceBlue")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00F0F8FF" };
                }
                else if (rowColor == "Lavender")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00E6E6FA" };
                }
                else if (rowColor == "GhostWhite")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00F8F8FF" };
                }
                else if (rowColor == "LavenderBlush")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFF0F5" };
                }
                else if (rowColor == "Gainsboro")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00DCDCDC" };
                }
                else if (rowColor == "LightGrey")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00D3D3D3" };
                }
                else if (rowColor == "PeachPuff")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFDAB9" };
                }
                else if (rowColor == "Bisque")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFE4C4" };
                }
                else if (rowColor == "NavajoWhite")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFDEAD" };
                }
                else if (rowColor == "Moccasin")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFE4B5" };
                }
                else if (rowColor == "Wheat")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00F5DEB3" };
                }
                else if (rowColor == "Pink")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFC0CB" };
                }
                else if (rowColor == "LightPink")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFB6C1" };
                }
                else if (rowColor == "Silver")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00C0C0C0" };
                }
                else if (rowColor == "LightGreen")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "0090EE90" };
                }
                else if (rowColor == "PaleGreen")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "0098FB98" };
                }
                else if (rowColor == "Aquamarine")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "007FFFD4" };
                }
                else if (rowColor == "PowderBlue")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00B0E0E6" };
                }
                else if (rowColor == "LightBlue")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00ADD8E6" };
                }
                else if (rowColor == "SkyBlue")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "0087CEEB" };
                }
                else if (rowColor == "LightSkyBlue")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "0087CEFA" };
                }
                else if (rowColor == "LightSteelBlue")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00B0C4DE" };
                }
                else if (rowColor == "HotPink")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FF69B4" };
                }
                else if (rowColor == "RosyBrown")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00BC8F8F" };
                }
                else if (rowColor == "Tomato")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FF6347" };
                }
                else if (rowColor == "SandyBrown")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00F4A460" };
                }
                else if (rowColor == "CornflowerBlue")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "006495ED" };
                }
                else if (rowColor == "Red")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FF0000" };
                }
                else if (rowColor == "OrangeRed")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FF4500" };
                }
                else if (rowColor == "Orange")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFA500" };
                }
                else if (rowColor == "GreenYellow")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00ADFF2F" };
                }
                else if (rowColor == "Blue")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "000000FF" };
                }
                else if (rowColor == "Chocolate")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00D2691E" };
                }
                else if (rowColor == "LightSeaGreen")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "0020B2AA" };
                }
                else if (rowColor == "Olive")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00808000" };
                }
                else if (rowColor == "Green")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00008000" };
                }
                else if (rowColor == "Black")
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00000000" };
                }
                else
                {
                    foregroundColor5 = new ForegroundColor() { Rgb = "00FFFFFF" };
                }
            }
            else
            {
                foregroundColor5 = new ForegroundColor() { Rgb = "00B0E0E6" };
            }
            // As with fill 2, the solid pattern paints the foreground colour chosen above.
            BackgroundColor backgroundColor3 = new BackgroundColor() { Rgb = "00FFA500" };

            patternFill4.Append(foregroundColor5);
            patternFill4.Append(backgroundColor3);

            fill4.Append(patternFill4);

            Fill fill5 = new Fill();

            PatternFill patternFill5 = new PatternFill() { PatternType = PatternValues.Solid };
            ForegroundColor foregroundColor6 = new ForegroundColor() { Rgb = "FFFFFF00" };
            BackgroundColor backgroundColor4 = new BackgroundColor() { Indexed = 64U };

            patternFill5.Append(foregroundColor6);
            patternFill5.Append(backgroundColor4);

            fill5.Append(patternFill5);

            fills1.Append(fill1);
            fills1.Append(fill2);
            fills1.Append(fill3);
            fills1.Append(fill4);
            fills1.Append(fill5);

            // Borders by position: 0 thin on all four sides with an empty diagonal, 1 thin on all
            // four sides, 2 thin left, right and bottom, 3 thin right and bottom.
            Borders borders1 = new Borders() { Count = 1U };

            Border border1 = new Border(new OpenXmlElement[] { new LeftBorder() { Style = BorderStyleValues.Thin }
        ,new RightBorder() { Style = BorderStyleValues.Thin }
        ,new TopBorder() { Style = BorderStyleValues.Thin }
        ,new BottomBorder() { Style = BorderStyleValues.Thin } });

            Border border2 = new Border();
            LeftBorder leftBorder2 = new LeftBorder() { Style = BorderStyleValues.Thin };
            RightBorder rightBorder2 = new RightBorder() { Style = BorderStyleValues.Thin };
            TopBorder topBorder2 = new TopBorder() { Style = BorderStyleValues.Thin };
            BottomBorder bottomBorder2 = new BottomBorder() { Style = BorderStyleValues.Thin };
            DiagonalBorder diagonalBorder1 = new DiagonalBorder();

            Border border4 = new Border(new OpenXmlElement[] { new LeftBorder() { Style = BorderStyleValues.Thin }
        ,new RightBorder() { Style = BorderStyleValues.Thin }
        ,new BottomBorder() { Style = BorderStyleValues.Thin } });

            Border border5 = new Border(new OpenXmlElement[] { new RightBorder() { Style = BorderStyleValues.Thin }
        ,new BottomBorder() { Style = BorderStyleValues.Thin } });

            border2.Append(leftBorder2);
            border2.Append(rightBorder2);
            border2.Append(topBorder2);
            border2.Append(bottomBorder2);
            border2.Append(diagonalBorder1);

            borders1.Append(border2);
            borders1.Append(border1);
            borders1.Append(border4);
            borders1.Append(border5);

            // CellStyleFormats holds the one master format that every cell format below points to
            // through FormatId 0, and that the Normal cell style names.
            CellStyleFormats cellStyleFormats1 = new CellStyleFormats() { Count = 1U };
            CellFormat cellFormat1 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 0U, BorderId = 0U };

            cellStyleFormats1.Append(cellFormat1);

            // Cell formats by position, which are the StyleIndex values the writers use. 0 is the
            // default. 1 is font 1, fill 2 and border 1, for table headers. 2 is font 0, fill 3
            // and border 3, for info keys and table column A. 3 is border 2, for info values and
            // table column B. 4 is font 4, for the Info title.
            CellFormats cellFormats1 = new CellFormats() { Count = 4U };
            CellFormat cellFormat2 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 0U, BorderId = 0U, FormatId = 0U };
            CellFormat cellFormat3 = new CellFormat() { NumberFormatId = 0U, FontId = 1U, FillId = 2U, BorderId = 1U, FormatId = 0U, ApplyFill = true, ApplyBorder = true };
            CellFormat cellFormat4 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 3U, BorderId = 3U, FormatId = 0U, ApplyFill = true, ApplyBorder = true };
            CellFormat cellFormat5 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, BorderId = 2U, FormatId = 0U, ApplyFill = true, ApplyBorder = true };

            CellFormat cellFormat6 = new CellFormat() { NumberFormatId = 0U, FontId = 4U, BorderId = 0U, FormatId = 0U, ApplyFill = true };

            cellFormats1.Append(cellFormat2);
            cellFormats1.Append(cellFormat3);
            cellFormats1.Append(cellFormat4);
            cellFormats1.Append(cellFormat5);
            cellFormats1.Append(cellFormat6);

            CellStyles cellStyles1 = new CellStyles() { Count = 1U };
            CellStyle cellStyle1 = new CellStyle() { Name = "Normal", FormatId = 0U, BuiltinId = 0U };

            cellStyles1.Append(cellStyle1);
            // No differential formats are defined. TableStyles only names the default table and
            // pivot styles and adds no styles of its own.
            DifferentialFormats differentialFormats1 = new DifferentialFormats() { Count = 0U };

            TableStyles tableStyles1 = new TableStyles() { Count = 0U, DefaultTableStyle = "TableStyleMedium2", DefaultPivotStyle = "PivotStyleMedium9" };

            StylesheetExtensionList stylesheetExtensionList1 = new StylesheetExtensionList();

            // The extension list holds a single empty entry identified by its URI.
            StylesheetExtension stylesheetExtension1 = new StylesheetExtension() { Uri = "{EB79DEF2-80B8-43e5-95BD-54CBDDF9020C}" };


            stylesheetExtensionList1.Append(stylesheetExtension1);

            // The lists are appended in the order that the stylesheet schema sets: fonts, fills,
            // borders, cell style formats, cell formats, cell styles, differential formats, table
            // styles, then extensions.
            stylesheet.Append(fonts1);
            stylesheet.Append(fills1);
            stylesheet.Append(borders1);
            stylesheet.Append(cellStyleFormats1);
            stylesheet.Append(cellFormats1);
            stylesheet.Append(cellStyles1);
            stylesheet.Append(differentialFormats1);
            stylesheet.Append(tableStyles1);
            stylesheet.Append(stylesheetExtensionList1);

            return stylesheet;
        }

    }
}
