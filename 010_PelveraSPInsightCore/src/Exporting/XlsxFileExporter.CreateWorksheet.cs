/*
 * Writes query or table results into worksheets of an .xlsx file at excelFileName, streaming rows
 * with an OpenXmlWriter instead of building each sheet in memory. OpenDocument creates the
 * workbook, its first sheet with a title cell in A3, and the stylesheet whose indices 0, 1 and 5
 * the cells refer to. The two CreateWorksheet overloads then reopen that same file and each append
 * one more sheet. Every method writes a header row of field names at row 4 and one row per record
 * from row 5, choosing per value between a numeric cell and a text cell. Errors inside the try
 * blocks are logged and swallowed, so the returned Task still completes normally.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Threading.Tasks;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Exporting
{
    
    public partial class XlsxFileExporter: IDisposable
    {


        /// <summary>
        /// Creates the final document
        /// </summary>
        public async Task CreateWorksheet(string worksheetName, string query, int SheetId, Action<string> progress=null)
        {
            // Opening for editing needs an existing package whose workbook already has a Sheets
            // element, as OpenDocument writes; otherwise Sheets is null and the Append below
            // throws.
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Open(this.excelFileName, true))
            {
                // Only errors after opening are caught; a missing or locked file throws from the
                // Open above straight to the caller.
                try
                {

                    //Opening document
                    progress?.Invoke("Opening Workbook Document...Done\n");

                    // The new part gets a relationship id from the workbook part, and the Sheet
                    // entry uses that id to point at it; the part stays empty until the writer
                    // below fills it.
                    WorksheetPart workSheetPart = spreadsheetDocument.WorkbookPart.AddNewPart<WorksheetPart>();
                    DocumentFormat.OpenXml.Spreadsheet.Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.Sheets;
                    // SheetId comes from the caller and is cast unchecked, so a negative value
                    // wraps, e.g. -1 becomes 4294967295; callers must pass a positive id not used
                    // by another sheet in the file.
                    DocumentFormat.OpenXml.Spreadsheet.Sheet sheet = new Sheet()
                    {
                        Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(workSheetPart),
                        SheetId = (uint)SheetId,
                        Name = worksheetName
                    };

                    sheets.Append(sheet);

                    // SqlReader is awaited to run the query, and the using block disposes the
                    // reader even if writing fails.
                    using (SqlDataReader sqlReader = await SqlReader(query))
                    {
                        string temp = "";
                        // col is read once and reused for the letters and every data row, so all
                        // rows are as wide as the result set.
                        int col = sqlReader.FieldCount;
                        string[] re = new string[col];
                        for (int i = 0; i < col; i++)
                        {
                            // re[i] holds the letters for field i; a cell reference is these
                            // letters plus the row number, so if re[0] is "A", row 5 gives "A5".
                            re[i] = GetExcelColumnName(i);
                        }
                        //open an OpenXmlWriter for used to access worksheetpart.
                        OpenXmlWriter oxw1 = OpenXmlWriter.Create(workSheetPart);
                        // Worksheet and SheetData are opened as start elements so rows can be
                        // streamed one at a time.
                        oxw1.WriteStartElement(new Worksheet());
                        oxw1.WriteStartElement(new SheetData());
                        // counter1 is the next row index; rows 1 to 3 stay empty in this sheet,
                        // and the header goes at row 4.
                        uint counter1 = 4;
                        while (await sqlReader.ReadAsync())
                        {
                            // The header is written only when the first record arrives, so an
                            // empty result gives a sheet with no rows at all, not even headers.
                            if (counter1 == 4)
                            {
                                oxw1.WriteStartElement(new Row() { RowIndex = counter1 });
                                for (int i = 0; i <= sqlReader.FieldCount - 1; i++)
                                {
                                    // Header cells take the column letter and row number, and use
                                    // style index 1.
                                    WriteCell(re[i] + counter1, sqlReader.GetName(i), ref oxw1, 1);
                                }

                                // Moving to 5 here lets the data block below run in the same
                                // iteration, so the first record lands at row 5 instead of being
                                // skipped; the second record then goes to row 6.
                                counter1 = counter1 + 1;
                                oxw1.WriteEndElement();
                            }
                            double numbers = 0;
                            long lngNumbers = 0;
                            DateTime dateTimeCheck = Convert.ToDateTime("01/01/0001 00:00:00");
                            // After the first record counter1 is never below 5, so this block runs
                            // for every record.
                            if (counter1 >= 5)
                            {
                                oxw1.WriteStartElement(new Row() { RowIndex = counter1 });
                                for (int j = 0; j < col; j++)
                                {
                                    // DBNull becomes an empty string here, which fails both parses
                                    // and becomes a text cell; dates and other values are turned
                                    // into text with the current culture.
                                    temp = sqlReader.GetValue(j).ToString();
                                    numbers = 0;
                                    // TryParse reads temp with the current culture and the value
                                    // is rewritten in invariant culture, so under a culture with
                                    // comma decimals "3,5" is stored as "3.5".
                                    if ((double.TryParse(temp, out numbers)) || (long.TryParse(temp, out lngNumbers)))
                                    {
                                        temp = numbers.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                        // Numeric strings go through InsertCellInWorksheet and all
                                        // other text through WriteCell, both with style index 0.
                                        InsertCellInWorksheet((re[j] + counter1.ToString()), temp, ref oxw1, 0);
                                    }
                                    else
                                    {
                                        WriteCell((re[j] + counter1.ToString()), temp, ref oxw1, 0);

                                    }
                                }

                                counter1 = counter1 + 1;
                                // Ending the Row here keeps each record's row a sibling under
                                // SheetData before the next one starts.
                                oxw1.WriteEndElement();
                            }

                        }

                        // This end call closes SheetData, the innermost open element, and the
                        // writer is then closed so the part's content is complete before the
                        // workbook is saved.
                        oxw1.WriteEndElement();
                        oxw1.Close();

                        sqlReader.Close();
                        // Saves the workbook XML holding the new Sheet entry before the package is
                        // closed.
                        spreadsheetDocument.WorkbookPart.Workbook.Save();

                        spreadsheetDocument.Close();
                    }

                    //Document saved
                    progress?.Invoke($"{worksheetName}Document Saved...Done\n");

                }
                catch (Exception ex)
                {
                    // The exception is logged and not rethrown, so the caller's await completes
                    // normally and no saved message is reported.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateWorksheet", ex);
                }
                
            }
        }










        /// <summary>
        /// Creates excel file with exported data to final excel
        /// </summary>
        public async Task CreateWorksheet(DataTableReader dataReader, string worksheetName, int SheetId, Action<string> progress = null)
        {

            // Same layout as the query overload, but it reads from a DataTableReader the caller
            // supplies instead of running a query.
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Open(this.excelFileName, true))
            {
                try
                {
                    //Opening document
                    progress?.Invoke("Opening Workbook Document...Done\n");

                    WorksheetPart workSheetPart = spreadsheetDocument.WorkbookPart.AddNewPart<WorksheetPart>();
                    DocumentFormat.OpenXml.Spreadsheet.Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.Sheets;
                    DocumentFormat.OpenXml.Spreadsheet.Sheet sheet = new Sheet()
                    {
                        Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(workSheetPart),
                        SheetId = (uint)SheetId,
                        Name = worksheetName
                    };

                    // The new Sheet entry is appended after any sheets already in the file, so
                    // sheet order follows call order.
                    sheets.Append(sheet);
                    string temp = "";
                    int col = dataReader.FieldCount;
                    string[] re = new string[col];
                    for (int i = 0; i < col; i++)
                    {
                        re[i] = GetExcelColumnName(i);
                    }
                    //open an OpenXmlWriter for used to access worksheetpart.
                    OpenXmlWriter oxw1 = OpenXmlWriter.Create(workSheetPart);
                    oxw1.WriteStartElement(new Worksheet());
                    oxw1.WriteStartElement(new SheetData());
                    uint counter1 = 4;
                    // As above, the header row is written only once a first record exists.
                    while (await dataReader.ReadAsync())
                    {
                        if (counter1 == 4)
                        {
                            oxw1.WriteStartElement(new Row() { RowIndex = counter1 });
                            for (int i = 0; i <= dataReader.FieldCount - 1; i++)
                            {
                                // Header cells use style index 1 from the stylesheet OpenDocument
                                // created.
                                WriteCell(re[i] + counter1, dataReader.GetName(i), ref oxw1, 1);
                            }

                            // Advancing to 5 lets the same record also be written as the first
                            // data row below.
                            counter1 = counter1 + 1;
                            oxw1.WriteEndElement();
                        }
                        double numbers = 0;
                        long lngNumbers = 0;
                        DateTime dateTimeCheck = Convert.ToDateTime("01/01/0001 00:00:00");
                        if (counter1 >= 5)
                        {
                            oxw1.WriteStartElement(new Row() { RowIndex = counter1 });
                            for (int j = 0; j < col; j++)
                            {
                                temp = dataReader.GetValue(j).ToString();
                                numbers = 0;
                                // Current-culture parse, invariant-culture output, as in the query
                                // overload.
                                if ((double.TryParse(temp, out numbers)) || (long.TryParse(temp, out lngNumbers)))
                                {
                                    temp = numbers.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                    InsertCellInWorksheet((re[j] + counter1.ToString()), temp, ref oxw1, 0);
                                }
                                else
                                {
                                    WriteCell((re[j] + counter1.ToString()), temp, ref oxw1, 0);

                                }

                 
                            }

                            counter1 = counter1 + 1;
                            oxw1.WriteEndElement();
                        }

                    }
                  
                    oxw1.WriteEndElement();
                    oxw1.Close();

                    // The caller's reader is closed here, so it cannot be read again after this
                    // method returns.
                    dataReader.Close();
                    // Saves the workbook XML holding the new Sheet entry before the package is
                    // closed.
                    spreadsheetDocument.WorkbookPart.Workbook.Save();

                    spreadsheetDocument.Close();

                    //Document saved
                    progress?.Invoke($"{worksheetName}Document Saved...Done\n");
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateWorksheet", ex);
                }




            }


        }




        /// <summary>
        /// Opens a new Excel document for writing the site collection lists
        /// </summary>
        public async Task OpenDocument(string worksheetName, DataTableReader dataReader, Action<string> progress = null)
        {

            // Create starts a new package at excelFileName, replacing any file already there, so
            // this must run before the CreateWorksheet overloads append to it.
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Create(this.excelFileName, SpreadsheetDocumentType.Workbook))
            {
                // Errors from Create itself are not caught here; only the later steps are logged
                // and swallowed.
                try
                {
                    WorkbookPart workbookpart = spreadsheetDocument.AddWorkbookPart();
                    // An empty Workbook root has to exist before the Sheets element can be added
                    // to it.
                    workbookpart.Workbook = new DocumentFormat.OpenXml.Spreadsheet.Workbook();
                    var worksheetPart = workbookpart.AddNewPart<WorksheetPart>();

                    // This Sheets element is the one the CreateWorksheet overloads later read and
                    // append to.
                    Sheets workSheets = spreadsheetDocument.WorkbookPart.Workbook.AppendChild<Sheets>(new Sheets());



                    Sheet sheet = new Sheet()
                    {
                        Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart),
                        SheetId = 1,
                        Name = worksheetName
                    };

                    workSheets.Append(sheet);

                    // The styles part belongs to the workbook, so style indices 0, 1 and 5 used
                    // here also serve sheets added later by CreateWorksheet.
                    WorkbookStylesPart bookStylePart = spreadsheetDocument.WorkbookPart.AddNewPart<WorkbookStylesPart>();


                    string tempData = "";
                    int col = dataReader.FieldCount;
                    string[] re = new string[col];
                    for (int i = 0; i < col; i++)
                    {
                        re[i] = GetExcelColumnName(i);
                    }
                    bookStylePart.Stylesheet = CreateStylesheet();
                    // The stylesheet is saved now, before the worksheet data is streamed.
                    bookStylePart.Stylesheet.Save();
                    //open an OpenXmlWriter for used to access worksheetpart.
                    OpenXmlWriter oxw1 = OpenXmlWriter.Create(worksheetPart);
                    oxw1.WriteStartElement(new Worksheet());
                    oxw1.WriteStartElement(new SheetData());
                    // Row 3 holds a title, the sheet name in A3 with style index 5; rows 1 and 2
                    // stay empty.
                    oxw1.WriteStartElement(new Row() { RowIndex = 3 });
                    tempData = worksheetName;
                    WriteCell("A3", tempData, ref oxw1, 5);
                    oxw1.WriteEndElement();




                    // Header at row 4 and data from row 5, matching the layout of the
                    // CreateWorksheet overloads.
                    uint counter1 = 4;
                    while (await dataReader.ReadAsync())
                    {
                        //for header columns
                        if (counter1 == 4)
                        {
                            oxw1.WriteStartElement(new Row() { RowIndex = counter1 });
                            for (int i = 0; i <= dataReader.FieldCount - 1; i++)
                            {
                                WriteCell(re[i] + counter1, dataReader.GetName(i), ref oxw1, 1);
                            }

                            // Advancing to 5 lets the data block below write this same record at
                            // row 5.
                            counter1 = counter1 + 1;
                            oxw1.WriteEndElement();
                        }

                        //excludes the header rows


                        double numbers = 0;
                        long lngNumbers = 0;
                        DateTime dateTimeCheck = Convert.ToDateTime("01/01/0001 00:00:00");
                        if (counter1 >= 5)
                        {
                            oxw1.WriteStartElement(new Row() { RowIndex = counter1 });
                            for (int j = 0; j < col; j++)
                            {
                                // DBNull becomes an empty string and is written as a text cell.
                                tempData = dataReader.GetValue(j).ToString();
                                numbers = 0;
                                if ((double.TryParse(tempData, out numbers)) || (long.TryParse(tempData, out lngNumbers)))
                                {
                                    // Current-culture parse, invariant-culture output, as in the
                                    // other methods.
                                    tempData = numbers.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                    InsertCellInWorksheet((re[j] + counter1.ToString()), tempData, ref oxw1, 0);
                                }
                                else
                                {
                                    WriteCell((re[j] + counter1.ToString()), tempData, ref oxw1, 0);
                                }
                            }

                            counter1 = counter1 + 1;
                            oxw1.WriteEndElement();
                        }

                    }

                    // Closes SheetData, then the writer, so the part is complete before the
                    // workbook is saved.
                    oxw1.WriteEndElement();
                    oxw1.Close();

                    dataReader.Close();
                    spreadsheetDocument.WorkbookPart.Workbook.Save();

                    spreadsheetDocument.Close();

                    //Document saved
                    progress?.Invoke($"{worksheetName}Document Saved...Done\n");
                }
                catch (Exception ex)
                {
                    // Logged and swallowed, so the caller's await completes normally and no saved
                    // message is reported.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateWorksheet", ex);
                }
            }


        }
    }
}
