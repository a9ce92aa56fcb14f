/*
 * Writes the records of a DataTableReader into a new single-sheet .xlsx file at excelFileName with
 * the OpenXML SDK, building the workbook, worksheet and styles parts before streaming each record
 * in as one row. A title cell goes in row 1 and records start at row 4. The first column is
 * written as text, and each later column is compared with the second column so that values
 * differing from it get their own style index. The reader is closed on every path, and the
 * optional progress callback reports the start, each row and the end.
 */
namespace Pelvera.SPInsight.Core.Exporting
{
    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;
    using System;
    using System.Data.SqlClient;
    using System.IO;
    using System.Linq;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using System.Data;
    using System.Globalization;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Security.Cryptography;

    public partial class XlsxFileExporter : IDisposable
    {
        /// <summary>
        /// Reads dataReader forward from its current position with ReadAsync; the token is checked
        /// only once, before any part is added, so a started export runs to the end.
        /// </summary>
        private async Task PopulateDataAsync(string worksheetName, DataTableReader dataReader, CancellationToken token, Action<string> progress)
        {
            // SpreadsheetDocument.Create makes a new package at excelFileName, replacing any file
            // already there.
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Create(this.excelFileName, SpreadsheetDocumentType.Workbook))
            {
                try
                {
                    if (progress != null)
                        progress("Started");
                    // Check for cancellation
                    if (token.IsCancellationRequested)
                    {
                        // Returning here still runs the finally block, so the reader is closed
                        // even when nothing is written.
                        return;
                    }
                    WorkbookPart workbookPart = spreadsheetDocument.AddWorkbookPart();
                    workbookPart.Workbook = new Workbook();
                    WorksheetPart worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                    worksheetPart.Worksheet = new Worksheet(new SheetData());
                    // The Sheets entry links to the worksheet part through its relationship id;
                    // SheetId is fixed at 1 because only one sheet is ever added.
                    Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.AppendChild(new Sheets());
                    Sheet sheet = new Sheet()
                    {
                        Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart),
                        SheetId = 1,
                        Name = worksheetName
                    };
                    sheets.Append(sheet);
                    // SetColumnWidth is called only for columns 1 to 3, with 51, 45 and 40; any
                    // further columns get no call.
                    this.SetColumnWidth(worksheetPart.Worksheet, 1, 51);
                    this.SetColumnWidth(worksheetPart.Worksheet, 2, 45);
                    this.SetColumnWidth(worksheetPart.Worksheet, 3, 40);
                    var sheetData = worksheetPart.Worksheet.GetFirstChild<SheetData>();
                    // The style indexes 1, 4, 5 and 6 used below point into the stylesheet built
                    // by CreateStylesheet, so reordering its formats changes how these cells look.
                    var stylesPart = spreadsheetDocument.WorkbookPart.AddNewPart<WorkbookStylesPart>();
                    stylesPart.Stylesheet = this.CreateStylesheet();
                    stylesPart.Stylesheet.Save();
                    string cellValue = "";
                    int current = 1;
                    var fieldCount = dataReader.FieldCount;
                    // writeRow is the 1-based sheet row of the next record; row 1 holds the title
                    // and rows 2 and 3 stay empty.
                    int writeRow = 4;
                    double dbl = 0;
                    long lng = 0;

                    // Column names are computed once per field, and each cell reference is the
                    // name plus the row number.
                    string[] colAlpha = new string[fieldCount];

                    for (int a = 0; a < fieldCount; a++)
                        colAlpha[a] = GetColumnName(a);

                    Worksheet worksheet = worksheetPart.Worksheet;

                    // The filter spans the first to the last column on row 5, e.g. "A5:C5" if
                    // GetColumnName gives A and C; with zero fields First() throws
                    // InvalidOperationException, which is rethrown after the reader is closed.
                    AutoFilter autoFilter = new AutoFilter() { Reference = colAlpha.First().ToString() + "5:" + colAlpha.Last().ToString()+"5" };
                    worksheet.Append(autoFilter);

                    // The title is an inline string in C1 with style 5, so it needs no shared
                    // string table.
                    var headerRow = new Row { RowIndex = 1 };
                    cellValue = "Compare Report";
                    Cell headercell = new Cell()
                    {

                        InlineString = new InlineString(new Text(cellValue)),
                        CellReference = "C1",
                        DataType = CellValues.InlineString,
                        StyleIndex = 5
                    };
                    headerRow.AppendChild(headercell);
                    sheetData.AppendChild(headerRow);

                    // Each record becomes one row, and progress is reported once per row.
                    while (await dataReader.ReadAsync())
                    {
                        var row = new Row { RowIndex = (uint)(writeRow) };
                        // The first column is always inline text with style 1, even when it holds
                        // a number.
                        cellValue = dataReader.GetValue(0).ToString();
                        Cell cell = new Cell()
                        {
                            DataType = CellValues.InlineString,
                            CellReference = colAlpha[0] + writeRow,
                            InlineString = new InlineString(new Text(cellValue)),
                            StyleIndex = 1
                        };
                        row.AppendChild(cell);
                        for (int iCol = 1; (iCol < fieldCount); iCol++)
                        {
                            // Every column is compared as a string with column 1, so column 1
                            // always matches itself; e.g. for "X","5","5","7" column 2 is plain,
                            // while column 3 differs and gets style 4 (style 6 on row 4).
                            var uatValue = dataReader.GetValue(1).ToString();
                            cellValue = dataReader.GetValue(iCol).ToString();
                            if(uatValue == cellValue)
                            {
                                // double.TryParse uses the current culture and long.TryParse is
                                // tried only when it fails; a match writes a Number cell, anything
                                // else an inline string.
                                if ((double.TryParse(cellValue, out dbl) == true) || (long.TryParse(cellValue, out lng) == true))
                                {
                                    // Writing with the invariant culture keeps a dot as the
                                    // decimal separator in the cell XML; e.g. "1,5" parsed under a
                                    // comma-decimal culture is stored as 1.5.
                                    cellValue = dbl.ToString(CultureInfo.InvariantCulture);
                                    Cell c = new Cell()
                                    {
                                        DataType = CellValues.Number,
                                        CellReference = colAlpha[iCol] + writeRow,
                                        CellValue = new CellValue(cellValue)
                                    };
                                    row.AppendChild(c);
                                }
                                else
                                {
                                    Cell c = new Cell()
                                    {
                                        DataType = CellValues.InlineString,
                                        CellReference = colAlpha[iCol] + writeRow,
                                        InlineString = new InlineString(new Text(cellValue))
                                    };
                                    row.AppendChild(c);
                                }
                            }
                            else
                            {
                                // Values that differ from column 1 get style 4 on every record
                                // after the first; the first record, on row 4, uses style 6
                                // instead.
                                if (writeRow != 4) { 
                                if ((double.TryParse(cellValue, out dbl) == true) || (long.TryParse(cellValue, out lng) == true))
                                {
                                    cellValue = dbl.ToString(CultureInfo.InvariantCulture);
                                    Cell c = new Cell()
                                    {
                                        DataType = CellValues.Number,
                                        CellReference = colAlpha[iCol] + writeRow,
                                        CellValue = new CellValue(cellValue),
                                        StyleIndex = 4
                                    };
                                    row.AppendChild(c);
                                }
                                else
                                {
                                    Cell c = new Cell()
                                    {
                                        DataType = CellValues.InlineString,
                                        CellReference = colAlpha[iCol] + writeRow,
                                        InlineString = new InlineString(new Text(cellValue)),
                                        StyleIndex = 4
                                    };
                                    row.AppendChild(c);
                                }

                                }
                                else
                                {
                                    if ((double.TryParse(cellValue, out dbl) == true) || (long.TryParse(cellValue, out lng) == true))
                                    {
                                        cellValue = dbl.ToString(CultureInfo.InvariantCulture);
                                        Cell c = new Cell()
                                        {
                                            DataType = CellValues.Number,
                                            CellReference = colAlpha[iCol] + writeRow,
                                            CellValue = new CellValue(cellValue),
                                            StyleIndex = 6
                                        };
                                        row.AppendChild(c);
                                    }
                                    else
                                    {
                                        Cell c = new Cell()
                                        {
                                            DataType = CellValues.InlineString,
                                            CellReference = colAlpha[iCol] + writeRow,
                                            InlineString = new InlineString(new Text(cellValue)),
                                            StyleIndex = 6
                                        };
                                        row.AppendChild(c);
                                    }

                                }
                            }


                        }
                        // The row is appended only after all its cells, so cells stay in column
                        // order within it.
                        sheetData.AppendChild(row);
                    
                    writeRow += 1;

                    current += 2;
                        if (progress != null)
                            progress("In process");
                    }
                // The workbook is saved and the package closed before the final progress message,
                // so "Farms Added" is reported only after a full write.
                spreadsheetDocument.WorkbookPart.Workbook.Save();
                
                spreadsheetDocument.Close();
                    if (progress != null)
                        progress("Farms Added");

                }
                catch (Exception)
                {
                    // The bare throw keeps the original stack trace, and the finally block still
                    // runs first.
                    throw;
                }
                finally
                {
                    // The reader is closed on success, early return and failure alike, so the
                    // caller cannot read it again afterwards.
                    dataReader.Close();
                    
                }
            }
        }
    }
}
