/*
 * Builds a one-sheet Excel workbook at excelFileName that summarises an export. The layout runs
 * top to bottom: a heading at row 3, then key/value rows from summarydictionary, a blank row, then
 * a grid copied from dataReader, and finally the rows of statisticsdictionary. The stylesheet
 * comes from CreateStylesheet, and every style index passed to CreateTextCell and
 * CreateNumericCell points into it. Cells are streamed with an OpenXmlWriter, so each Row must be
 * started, filled and ended before the next one begins. Any exception is logged and swallowed, so
 * the caller's await always completes normally.
 */
namespace Pelvera.SPInsight.Core.Exporting
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Web.UI.WebControls;
    using System.Xml;
    using Pelvera.SPInsight.Core.Common;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;
    using DocumentFormat.OpenXml;
    using Pelvera.SPInsight.Core.Compare.ViewModels;
    using Pelvera.SPInsight.Core.Compare.DataModels;
    using System.Threading.Tasks;

    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Only ReadAsync is awaited, and the rest runs synchronously. Any of dataReader,
        /// statisticsdictionary, summarydictionary and progress may be null, and each null skips
        /// its section or its messages.
        /// </summary>
        public async Task CreateSummaryPage(string worksheetName, DataTableReader dataReader, Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, Action<string> progress)
        {
            // The using block disposes the package even when the catch below runs, so a failed
            // export can leave a partly written file.
            using (var spreadsheetDocument = SpreadsheetDocument.Create(excelFileName, SpreadsheetDocumentType.Workbook))
            {
                if (progress != null)
                {
                    progress("Creating Workbook Document");
                }
                try
                {
                    // Create a Workbook.

                    WorkbookPart workbookPart = spreadsheetDocument.AddWorkbookPart();
                    workbookPart.Workbook = new Workbook();

                    // Add a WorksheetPart to the WorkbookPart.

                    WorksheetPart workSheetPart = (WorksheetPart)workbookPart.AddNewPart<WorksheetPart>();

                    // Add Sheets to the Workbook.

                    Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.AppendChild<Sheets>(new Sheets());

                    // Append a new worksheet and associate it with the workbook.
                    Sheet sheet = new Sheet()
                    {
                        Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(workSheetPart),
                        SheetId = 1,
                        Name = worksheetName
                    };

                    // The sheet finds its worksheet part through the relationship id from
                    // GetIdOfPart. SheetId 1 is enough because this is the only sheet.
                    sheets.Append(sheet);

                    // The stylesheet is created and saved before any cell is written, so that the
                    // style indexes used below resolve.
                    WorkbookStylesPart wbsp = spreadsheetDocument.WorkbookPart.AddNewPart<WorkbookStylesPart>();
                    wbsp.Stylesheet = CreateStylesheet();

                    wbsp.Stylesheet.Save();

                    OpenXmlWriter writer;
                    // The writer streams XML straight into the worksheet part. By the schema,
                    // Columns must be written and closed before SheetData starts.
                    writer = OpenXmlWriter.Create(workSheetPart);
                    writer.WriteStartElement(new Worksheet());

                    writer.WriteStartElement(new Columns());
                    List<OpenXmlAttribute> attributes = new List<OpenXmlAttribute>();

                    // A single Column element covers columns A and B (min 1, max 2) and gives both
                    // a width of 35.
                    attributes.Add(new OpenXmlAttribute("min", null, "1"));
                    attributes.Add(new OpenXmlAttribute("max", null, "2"));
                    attributes.Add(new OpenXmlAttribute("width", null, "35"));
                    writer.WriteStartElement(new Column(), attributes);
                    writer.WriteEndElement();
                    writer.WriteEndElement();

                    writer.WriteStartElement(new SheetData());

                    // Rows 1 and 2 stay empty. Every row sets an explicit RowIndex, and every cell
                    // reference is a column letter plus that index, for example "A3".
                    int rowIndex = 3;

                    string summaryHeadingString = "";
                    string summaryData = "";
                    double d;
                    bool isHeading = true;
                    List<String> keyList = new List<string>();

                    //Write Summary Heading
                    writer.WriteStartElement(new Row() { RowIndex = (uint)(rowIndex) });
                    // An evaluation licence adds the 500-record notice to the heading text.
                    if (LicenseType == EvalTypeEnum.Eval)
                    {
                        summaryHeadingString = "Summary ( Note: This evaluation copy exports only the first 500 records ) ";
                    }
                    else
                    {
                        summaryHeadingString = "Summary";
                    }

                    CreateTextCell(GetColumnName(0) + rowIndex, summaryHeadingString, ref writer, 5);
                    writer.WriteEndElement();
                    rowIndex++;

                    keyList.Add("Feature Definitions");
                    keyList.Add("Servers");
                    keyList.Add("Services");
                    keyList.Add("Farm Solutions");
                    keyList.Add("Web Applications");
                    keyList.Add("");

                    // Each entry puts its key in column A with style 2 and its value in column B.
                    // For example, "12" becomes a numeric cell and "N/A" a text cell.
                    if (summarydictionary != null)
                    {
                        foreach (var record in summarydictionary)
                        {
                            writer.WriteStartElement(new Row() { RowIndex = (uint)(rowIndex) });
                            string value = "";
                            summaryData = record.Key.ToString();
                            // A null value makes ToString throw here, which jumps to the catch and
                            // leaves the sheet unfinished.
                            value = record.Value.ToString();
                            CreateTextCell(GetColumnName(0) + rowIndex, summaryData, ref writer, 2);

                            // TryParse reads the value with the current culture, but the cell is
                            // written in invariant form. Under a comma-decimal culture, "1,5"
                            // becomes the number 1.5, stored as "1.5".
                            if (Double.TryParse(value, out d))
                            {
                                value = d.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                CreateNumericCell(GetColumnName(1) + rowIndex, value, ref writer, 0);
                            }
                            else
                            {
                                CreateTextCell(GetColumnName(1) + rowIndex, value, ref writer, 0);
                            }
                            writer.WriteEndElement();
                            rowIndex++;
                        }
                    }
                    // Skips one row to leave a blank line between the summary and the data grid.
                    rowIndex++;

                    if (dataReader != null)
                    {
                        // Column letters are worked out once per field and reused for every row.
                        int maxColumn = dataReader.FieldCount;
                        bool[] headerCellTypeArray = new bool[maxColumn];
                        string[] columnStrings = new string[maxColumn];
                        for (int columnIndex = 0; columnIndex < maxColumn; columnIndex++)
                        {
                            columnStrings[columnIndex] = GetColumnName(columnIndex);
                        }
                        //Write Header

                        while (await dataReader.ReadAsync())
                        {
                            // The header row is written inside the read loop on the first
                            // successful read. A reader with no rows therefore produces neither a
                            // header nor data.
                            if (isHeading == true)
                            {
                                writer.WriteStartElement(new Row() { RowIndex = (uint)(rowIndex) });
                                for (int columnIndex = 0; columnIndex <= dataReader.FieldCount - 1; columnIndex++)
                                {
                                    String value = dataReader.GetName(columnIndex);
                                    // DecodeName restores characters that were escaped in XML
                                    // names, so "Total_x0020_Count" appears as "Total Count".
                                    value = XmlConvert.DecodeName(value);
                                    CreateTextCell(columnStrings[columnIndex] + rowIndex, value, ref writer, 1);
                                    headerCellTypeArray[columnIndex] = dataReader.GetDataTypeName(columnIndex).Contains("decimal") || dataReader.GetDataTypeName(columnIndex).Contains("int") || dataReader.GetDataTypeName(columnIndex).Contains("double") ? true : false;
                                }
                                rowIndex++;
                                writer.WriteEndElement();
                                isHeading = false;
                            }

                            //Write Data
                            long l = 0;
                            Convert.ToDateTime("01/01/0001 00:00:00");

                            if (rowIndex > 0)
                            {
                                writer.WriteStartElement(new Row() { RowIndex = (uint)(rowIndex) });
                                for (int columnIndex = 0; columnIndex < maxColumn; columnIndex++)
                                {
                                    // Every field is turned into a string before its type is
                                    // decided. DBNull becomes an empty text cell, and dates become
                                    // text in current-culture format.
                                    String value = dataReader.GetValue(columnIndex).ToString();
                                    value = XmlConvert.DecodeName(value);
                                    d = 0;

                                    int styleIndex = 0;
                                    // The first column gets style 2 to match the key column of the
                                    // summary above. Every other column keeps style 0.
                                    if (columnStrings[columnIndex] == "A")
                                    {
                                        styleIndex = 2;
                                    }
                                    else if (columnStrings[columnIndex] == "B")
                                    {
                                        styleIndex = 0;
                                    }

                                    // A value that parses as a double is written as a numeric cell
                                    // in invariant form. Anything else stays text.
                                    if (Double.TryParse(value, out d) || Int64.TryParse(value, out l))
                                    {
                                        value = d.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                        CreateNumericCell(columnStrings[columnIndex] + rowIndex, value, ref writer, styleIndex);
                                    }
                                    else
                                    {
                                        CreateTextCell(columnStrings[columnIndex] + rowIndex, value, ref writer, styleIndex);
                                    }
                                }
                                rowIndex++;
                                writer.WriteEndElement();
                            }

                            // The limits are compared with rowIndex, the sheet row number, not
                            // with the number of data rows. With RecordCount 500 and four summary
                            // entries, the header lands on row 9 and data fills rows 10 to 500, so
                            // 491 records are written.
                            if ((Product.EvalType != EvalTypeEnum.Eval) && (AgentLicenseType == EvalTypeEnum.Eval))
                            {
                                // When the product is not an evaluation but the agent licence is,
                                // RecordCount is the limit if it is positive. Otherwise
                                // MinRecordCount is used.
                                if (Product.RecordCount > 0)
                                {
                                    if (rowIndex > Product.RecordCount)
                                    {
                                        break;
                                    }
                                }
                                else if (rowIndex > Product.MinRecordCount)
                                {
                                    break;
                                }
                            }
                            else if (((Product.EvalType == EvalTypeEnum.Eval) || (AgentLicenseType == EvalTypeEnum.Eval)) && Product.RecordCount > 0 && rowIndex > Product.RecordCount)
                            {
                                break;
                            }
                        }
                        // Leaves a blank row between the grid and the statistics block.
                        rowIndex++;
                    }

                    //Compare Summary

                    if (statisticsdictionary != null)
                    {
                        // Rows follow the dictionary's enumeration order. A null int? prints as an
                        // empty string and so becomes a text cell.
                        foreach (var record in statisticsdictionary)
                        {
                            writer.WriteStartElement(new Row() { RowIndex = (uint)(rowIndex) });
                            string key = "";
                            string value = "";
                            key = record.Key.ToString();
                            value = record.Value.ToString();
                            // The "Statistics" key becomes a header row with "Count" beside it.
                            // This check comes first, so it wins even when that key is also the
                            // last entry.
                            if (key == "Statistics")
                            {
                                CreateTextCell(GetColumnName(0) + rowIndex, key, ref writer, 1);
                                CreateTextCell(GetColumnName(1) + rowIndex, "Count", ref writer, 1);
                            }
                            else if (record.Key == statisticsdictionary.Last().Key)
                            {
                                CreateTextCell(GetColumnName(0) + rowIndex, key, ref writer, 11);
                                if (Double.TryParse(value, out d))
                                {
                                    value = d.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                    CreateNumericCell(GetColumnName(1) + rowIndex, value, ref writer, 7);
                                }
                                else
                                {
                                    CreateTextCell(GetColumnName(1) + rowIndex, value, ref writer, 7);
                                }
                            }
                            else
                            {
                                // Ordinary statistics rows use style 8 for the label and style 12
                                // for the value.
                                CreateTextCell(GetColumnName(0) + rowIndex, key, ref writer, 8);
                                if (Double.TryParse(value, out d))
                                {
                                    value = d.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                    CreateNumericCell(GetColumnName(1) + rowIndex, value, ref writer, 12);
                                }
                                else
                                {
                                    CreateTextCell(GetColumnName(1) + rowIndex, value, ref writer, 12);
                                }
                            }
                            writer.WriteEndElement();
                            rowIndex++;
                        }
                    }

                    // "...Done" is reported before the writer is closed and the workbook saved, so
                    // the message comes slightly before the file is complete.
                    if (progress != null)
                    {
                        progress("...Done\n");
                    }

                    writer.WriteEndElement();
                    // Closing the writer flushes the streamed XML into the worksheet part. This
                    // has to happen before the workbook is saved.
                    writer.Close();

                    if (dataReader != null)
                    {
                        // The reader is closed only on this success path, after all of its rows
                        // have been written.
                        dataReader.Close();
                    }

                    // Saving the workbook part and then closing the package commits the finished
                    // file to excelFileName.
                    spreadsheetDocument.WorkbookPart.Workbook.Save();
                    spreadsheetDocument.Close();

                }
                catch (Exception ex)
                {
                    // Only the exception message is logged. The stack trace is lost, and the
                    // caller gets no sign that the export failed.
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("XlsxExporter", "CreateSummaryPage", ex.Message);
                }
            }
        }
    }
}
