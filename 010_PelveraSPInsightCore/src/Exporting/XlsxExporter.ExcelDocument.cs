/*
 * Writes Excel workbooks to the file named by excelFileName with the Open XML SDK, streaming each
 * worksheet through an OpenXmlWriter rather than building it in memory. CompareSummaryPage builds
 * a one-sheet index whose cells link to other sheets by name. CreateExcelDocument writes a
 * key/value summary, then a header and one row per item of a typed sequence, then optional
 * statistics, and moves the items onto extra sheets once MaxRowsPerSheet is passed. Both methods
 * use the stylesheet from CreateStylesheet, column letters from GetCharFromNumber and the
 * WriteTextCell and WriteNumericCell helpers, and the item count is capped by the license fields
 * LicenseType, AgentLicenseType and Product. Failures are written to the error log and not
 * rethrown.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Reflection;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Common;
using Pelvera.Windows.Application.Logging;


namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter:IDisposable
    {
        /// <summary>
        /// Creates a new workbook with one sheet. Cell A3 holds a title, and from row 4 down each
        /// dictionary value gets a cell that links to cell A1 of the sheet with that name. The
        /// dictionary keys are not used; only the values become cell text and link targets.
        /// </summary>
        public void CompareSummaryPage(string worksheetName, Dictionary<SPTreeNodeType, string> summarydictionary, CancellationToken cts, Action<String> progress = null)
        {
            // SpreadsheetDocument.Create replaces any existing file at excelFileName. The using
            // block disposes the package even when the catch below handles an exception.
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Create(excelFileName, SpreadsheetDocumentType.Workbook))
            {
                if (progress != null)
                {
                    progress("Creating Workbook Document");
                }
                try
                {
                    WorkbookPart workbookPart = spreadsheetDocument.AddWorkbookPart();
                    workbookPart.Workbook = new Workbook();

                    WorksheetPart worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                    // The Sheet entry ties the worksheet part to the workbook through its
                    // relationship id. SheetId 1 is fixed because this workbook only ever has this
                    // one sheet.
                    Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.AppendChild<Sheets>(new Sheets());
                    Sheet sheet = new Sheet()
                    {
                        Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart),
                        SheetId = 1,
                        Name = worksheetName
                    };
                    sheets.Append(sheet);
                    WorkbookStylesPart workbookStylesPart = spreadsheetDocument.WorkbookPart.AddNewPart<WorkbookStylesPart>();

                    // The stylesheet is saved before any cell is written, because the style
                    // indexes passed to WriteTextCell refer to entries in it.
                    workbookStylesPart.Stylesheet = this.CreateStylesheet();
                    workbookStylesPart.Stylesheet.Save();




                    Hyperlinks hyperlinks = null;
                    // OpenXmlWriter writes XML in the order of its calls, so the worksheet
                    // children must come in schema order: cols, then sheetData, then hyperlinks.
                    // Each WriteStartElement needs a matching WriteEndElement.
                    OpenXmlWriter writer = OpenXmlWriter.Create(worksheetPart);
                    writer.WriteStartElement(new Worksheet());



                    // A single column definition from min 1 to max 1 sets column A to width 35. No
                    // other column gets a width.
                    writer.WriteStartElement(new Columns());
                    List<OpenXmlAttribute> attributes1 = new List<OpenXmlAttribute>();
                    attributes1.Add(new OpenXmlAttribute("min", null, "1"));
                    attributes1.Add(new OpenXmlAttribute("max", null, "1"));
                    attributes1.Add(new OpenXmlAttribute("width", null, "35"));
                    attributes1.Add(new OpenXmlAttribute("bestfit", null, "1"));
                    writer.WriteStartElement(new Column(), attributes1);
                    writer.WriteEndElement();
                    writer.WriteEndElement();
                    writer.WriteStartElement(new SheetData());

                    string fulltext = "";
                    // The title goes in row 3, so rows 1 and 2 stay empty. Row indexes must go up
                    // from one row to the next because the rows are streamed.
                    writer.WriteStartElement(new Row()
                    {
                        RowIndex = 3
                    });
                    // Evaluation licenses get a note about the 500-record limit in the title. The
                    // limit itself is enforced by CreateExcelDocument, not here.
                    if (LicenseType.Equals(EvalTypeEnum.Eval))
                    {
                        fulltext = "Summary ( Note: This evaluation copy exports only the first 500 records ) ";
                    }
                    else
                    {
                        fulltext = "Summary";
                    }

                    WriteTextCell((GetCharFromNumber(0) + 3), fulltext, ref writer, 5);
                    writer.WriteEndElement();

                    string text;
                    int rowIndex = 4;
                    int index = 0;
                    // Hyperlinks are collected in memory while rows are streamed. They can only be
                    // written after sheetData is closed, because the hyperlinks element must
                    // follow it.
                    hyperlinks = new Hyperlinks();
                    if (summarydictionary != null)
                    {
                        foreach (KeyValuePair<SPTreeNodeType, string> texts in summarydictionary)
                        {
                            writer.WriteStartElement(new Row { RowIndex = Convert.ToUInt32(rowIndex) });

                            text = texts.Value.ToString();

                            // Each of these four entries moves itself and every entry after it one
                            // column to the right. For example, with "Feature Definitions" as the
                            // third value, that value and all later values are placed using
                            // GetCharFromNumber(1) instead of GetCharFromNumber(0).
                            if (text == "Feature Definitions" || text == "Site Collections Settings" || text == "Content DataBases" || text == "List Content Types")
                            {
                                index++;
                            }
                            else if (text == "Statistics")
                            {
                                // Only the label changes to "Farm". The link below is built from
                                // texts.Value, so it still points to the sheet named "Statistics".
                                text = "Farm";
                            }

                            WriteTextCell(GetCharFromNumber(index) + rowIndex.ToString(), text, ref writer, 9);
                            Hyperlink hyperlink = new Hyperlink();
                            hyperlink.Reference = GetCharFromNumber(index) + rowIndex.ToString();
                            // Sheet names that contain a space must be wrapped in single quotes in
                            // a cell reference. "Content DataBases" becomes 'Content
                            // DataBases'!A1, while "Statistics" stays Statistics!A1.
                            if (texts.Value.ToString().Contains(' '))
                            {
                                hyperlink.Location = "'" + texts.Value + "'" + "!A1";
                            }
                            else
                            {
                                hyperlink.Location = texts.Value + "!A1";
                            }
                            hyperlinks.Append(hyperlink);
                            writer.WriteEndElement();
                            rowIndex++;
                        }
                    }

                    if (progress != null)
                    {
                        progress("...Done\n");
                    }


                    // This closes sheetData, so the hyperlinks element is written after it, as the
                    // schema requires.
                    writer.WriteEndElement();
                    writer.WriteElement(hyperlinks);

                    writer.Close();

                    spreadsheetDocument.WorkbookPart.Workbook.Save();
                    spreadsheetDocument.Close();
                }
                catch (Exception ex)
                {
                    // Only the exception message is logged. The partly written package is still
                    // disposed by the using block.
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.
                                   WriteToLog("XlsxExporter",
                                   "CompareSummaryPage",
                                   ex.Message);
                }
            }
        }

        /// <summary>
        /// Finds a sheet by its exact, case-sensitive name and returns its worksheet part through
        /// the relationship id. First() throws InvalidOperationException when no sheet has that
        /// name.
        /// </summary>
        public WorksheetPart GetWorkSheetPart(WorkbookPart workbookPart, string sheetName)
        {
            string relId = workbookPart.Workbook.Descendants<Sheet>().Where(s => s.Name.Value.Equals(sheetName)).First().Id;

            return (WorksheetPart)workbookPart.GetPartById(relId);
        }


        /// <summary>
        /// Exports items of type T as rows, with one column per public property in TypeDescriptor
        /// order. An optional summary block comes before them and optional statistics come after
        /// the last data row. columnNames is not read. When cancellation is requested, the method
        /// returns before saving.
        /// </summary>
        public void CreateExcelDocument<T>(String worksheetName, IEnumerable<T> enumerable, Dictionary<string, Nullable<int>> statisticsdictionary = null, Dictionary<string, string> summarydictionary = null, Action<String> progress = null, CancellationToken token = new CancellationToken(), List<string> columnNames = null)
        {
            try
            {
                try
                {
                    // Names of 30 characters or more are replaced with "Sheet", which keeps them
                    // under Excel's 31-character limit for sheet names. A null name throws here;
                    // the exception is logged and the export continues with that name.
                    if (worksheetName.Length >= 30)
                    {
                        worksheetName = "Sheet";
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateExcelDcuemnt", "Sheet Name", ex);
                }
                using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Create(excelFileName, SpreadsheetDocumentType.Workbook))
                {
                    if (progress != null)
                    {
                        progress("Creating Workbook Document");
                    }
                    // The property descriptors fix both the column order and the header text
                    // (DisplayName) for every sheet this call writes.
                    PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(T));
                    try
                    {
                        // Cancelling here, or in the item loop, leaves the method through the
                        // using block, so the file is disposed without the closing writes or the
                        // workbook save.
                        if (token.IsCancellationRequested)
                        {
                            return;
                        }
                        WorkbookPart workbookPart = spreadsheetDocument.AddWorkbookPart();
                        workbookPart.Workbook = new Workbook();

                        WorksheetPart worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                        Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.AppendChild<Sheets>(new Sheets());
                        // SheetId comes from the currentSheetId field, which the overflow branch
                        // below increments. Its value therefore carries over to later calls on the
                        // same exporter.
                        Sheet sheet = new Sheet()
                        {
                            Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart),
                            SheetId = currentSheetId,
                            Name = worksheetName
                        };
                        sheets.Append(sheet);

                        WorkbookStylesPart workbookStylesPart = spreadsheetDocument.WorkbookPart.AddNewPart<WorkbookStylesPart>();

                        workbookStylesPart.Stylesheet = this.CreateStylesheet();
                        workbookStylesPart.Stylesheet.Save();

                        string fulltext = "";

                        // columnnames[j] is the column letter for property j. The first and last
                        // entries give the autofilter range. With no properties the array is
                        // empty, and First() on it throws when the first item is processed; the
                        // catch below logs that.
                        int count = properties.Count;
                        string[] columnnames = new string[count];
                        int i;
                        for (i = 0; i < count; i++)
                        {
                            columnnames[i] = GetCharFromNumber(i);
                        }
                        OpenXmlWriter writer = OpenXmlWriter.Create(worksheetPart);
                        // Kept at null until an item is processed. The last range built for a
                        // sheet is written after that sheet's sheetData.
                        AutoFilter autofilter = null; ;
                        writer.WriteStartElement(new Worksheet());



                        // Columns 1 and 2 get width 35 so the summary keys and values are
                        // readable. Other columns keep the default width.
                        writer.WriteStartElement(new Columns());
                        List<OpenXmlAttribute> attributes1 = new List<OpenXmlAttribute>();
                        attributes1.Add(new OpenXmlAttribute("min", null, "1"));
                        attributes1.Add(new OpenXmlAttribute("max", null, "2"));
                        attributes1.Add(new OpenXmlAttribute("width", null, "35"));
                        attributes1.Add(new OpenXmlAttribute("bestfit", null, "1"));
                        writer.WriteStartElement(new Column(), attributes1);
                        writer.WriteEndElement();
                        writer.WriteEndElement();
                        writer.WriteStartElement(new SheetData());

                        writer.WriteStartElement(new Row()
                        {
                            RowIndex = 3
                        });
                        if (LicenseType.Equals(EvalTypeEnum.Eval))
                        {
                            fulltext = "Summary ( Note: This evaluation copy exports only the first 500 records ) ";
                        }
                        else
                        {
                            fulltext = "Summary";
                        }

                        WriteTextCell((GetCharFromNumber(0) + 3), fulltext, ref writer, 5);
                        writer.WriteEndElement();

                        // Summary rows start at 4, right under the title in row 3. rowIndex is the
                        // next row to write, across all three blocks.
                        uint rowIndex = 4;
                        Double number = 0;
                        bool ismaxvalue = true;
                        long number1 = 0;
                        string value;
                        if (summarydictionary != null)
                        {
                            foreach (KeyValuePair<string, string> text in summarydictionary)
                            {
                                writer.WriteStartElement(new Row { RowIndex = Convert.ToUInt32(rowIndex) });
                                value = "";
                                fulltext = text.Key.ToString();
                                value = text.Value.ToString();

                                WriteTextCell((GetCharFromNumber(0) + rowIndex.ToString()), fulltext, ref writer, 2);
                                // Values that parse as a double are written again in invariant
                                // form, so a numeric cell always uses a dot decimal. For example,
                                // "1,5" parsed in a comma-decimal culture is stored as 1.5.
                                if (Double.TryParse(value, out number))
                                {
                                    value = number.ToString(CultureInfo.InvariantCulture);
                                    WriteNumericCell((GetCharFromNumber(1) + rowIndex.ToString()), value, ref writer, 0);
                                }
                                else
                                {
                                    WriteTextCell((GetCharFromNumber(1) + rowIndex.ToString()), value, ref writer, 0);
                                }
                                writer.WriteEndElement();


                                rowIndex++;
                            }
                            // Leaves one empty row after the summary. With three summary entries
                            // in rows 4 to 6, the item header goes in row 8.
                            rowIndex++;
                        }
                        // Counts the data rows written in all sheets. The license checks below
                        // compare it with the record limits.
                        int count1 = 0;

                        if (enumerable != null)
                        {
                            // i remembers the header row of the current sheet, which is where the
                            // autofilter range starts.
                            i = (int)rowIndex;
                            foreach (T item in enumerable)
                            {
                                // When the row index passes MaxRowsPerSheet, the current sheet is finished
                                // and the items continue on a new sheet. The new sheet's name is
                                // the base name with the counter appended, and its header row is
                                // written again because ismaxvalue is reset to true.
                                if (rowIndex > MaxRowsPerSheet)
                                {
                                    // Closes sheetData, writes the finished sheet's autofilter
                                    // after it as the schema requires, and then closes that
                                    // sheet's writer before a new one is created for the next
                                    // part.
                                    writer.WriteEndElement();
                                    if (autofilter != null)
                                    {
                                        writer.WriteStartElement(autofilter);
                                        writer.WriteEndElement();
                                    }
                                    writer.Close();
                                    // For example, if currentSheetId is 1 when the export starts,
                                    // the first overflow sheet gets SheetId 2 and the name
                                    // worksheetName followed by "2".
                                    this.currentSheetId++;
                                    worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                                    Sheets sheets1 = spreadsheetDocument.WorkbookPart.Workbook.GetFirstChild<Sheets>();

                                    Sheet sheet1 = new Sheet()
                                    {
                                        Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart),
                                        SheetId = this.currentSheetId,
                                        Name = worksheetName + this.currentSheetId
                                    };
                                    sheets1.Append(sheet1);
                                    writer = OpenXmlWriter.Create(worksheetPart);
                                    writer.WriteStartElement(new Worksheet());



                                    writer.WriteStartElement(new Columns());
                                    List<OpenXmlAttribute> attributes = new List<OpenXmlAttribute>();
                                    attributes.Add(new OpenXmlAttribute("min", null, "1"));
                                    attributes.Add(new OpenXmlAttribute("max", null, "2"));
                                    attributes.Add(new OpenXmlAttribute("width", null, "35"));
                                    attributes.Add(new OpenXmlAttribute("bestfit", null, "1"));
                                    writer.WriteStartElement(new Column(), attributes);
                                    writer.WriteEndElement();
                                    writer.WriteEndElement();
                                    writer.WriteStartElement(new SheetData());
                                    // A continuation sheet has no title or summary, so its header
                                    // goes straight into row 3.
                                    rowIndex = 3;
                                    i = (int)rowIndex;
                                    ismaxvalue = true;
                                }
                                // The range covers the header row through the row about to be
                                // written. It is rebuilt for each item, and only the last one for
                                // a sheet is kept. Header in row 8, first item: rowIndex is 8 and
                                // ismaxvalue is true, so the range ends at row 9, where the item
                                // lands. The next item gives rowIndex 10 and a range ending at row
                                // 10.
                                autofilter = new AutoFilter()
                                {
                                    Reference = columnnames.First().ToString() + i + ":" + columnnames.Last().ToString() + (ismaxvalue ? rowIndex + 1 : rowIndex)
                                };
                                if (token.IsCancellationRequested)
                                {
                                    return;
                                }


                                // The header row is written once per sheet, before that sheet's
                                // first item. ismaxvalue is true at the start and again after each
                                // overflow.
                                if (ismaxvalue)
                                {
                                    writer.WriteStartElement(new Row()
                                    {
                                        RowIndex = Convert.ToUInt32(rowIndex)
                                    });
                                    for (int j = 0; j < count; j++)
                                    {
                                        PropertyDescriptor Column = properties[j];
                                        fulltext = Column.DisplayName.ToString();
                                        WriteTextCell(columnnames[j] + rowIndex.ToString(), fulltext, ref writer, 1);
                                    }
                                    rowIndex++;
                                    writer.WriteEndElement();
                                    ismaxvalue = false;
                                }
                                if (rowIndex > 0)
                                {
                                    writer.WriteStartElement(new Row()
                                    {
                                        RowIndex = Convert.ToUInt32(rowIndex)
                                    });


                                    for (int j = 0; j < count; j++)
                                    {
                                        PropertyDescriptor column = properties[j];

                                        // A null property value becomes an empty text cell.
                                        if (properties[column.Name.ToString()].GetValue(item) == null)
                                        {
                                            fulltext = "";

                                        }
                                        else
                                        {
                                            fulltext = properties[column.Name.ToString()].GetValue(item).ToString();
                                        }
                                        number = 0;
                                        // Either successful parse sends the value to a numeric
                                        // cell. A whole number is written from the long, any other
                                        // number from the double, both in invariant form.
                                        bool isLong = long.TryParse(fulltext, out number1);
                                        if (isLong || Double.TryParse(fulltext, out number))
                                        {
                                            fulltext = isLong ? number1.ToString(CultureInfo.InvariantCulture) : number.ToString("R", CultureInfo.InvariantCulture);
                                            WriteNumericCell(columnnames[j] + rowIndex.ToString(), fulltext, ref writer, styleIndex: 0);
                                        }
                                        else
                                        {

                                            WriteTextCell(columnnames[j] + rowIndex.ToString(), fulltext, ref writer, styleIndex: 0);

                                        }


                                    }
                                    writer.WriteEndElement();
                                    rowIndex++;
                                    count1++;
                                }

                                // When the product is licensed but the agent is an evaluation, the
                                // cap is Product.RecordCount if it is set, and
                                // Product.MinRecordCount otherwise. The test runs after the row is
                                // written, so with a RecordCount of 500 the loop stops once count1
                                // reaches 501.
                                if (Product.EvalType != EvalTypeEnum.Eval && this.AgentLicenseType == EvalTypeEnum.Eval)
                                {
                                    if (Product.RecordCount > 0)
                                    {
                                        if (count1 > Product.RecordCount)
                                        {
                                            break;
                                        }
                                    }
                                    else if (count1 > Product.MinRecordCount)
                                    {

                                        break;
                                    }
                                }
                                else if ((Product.EvalType == EvalTypeEnum.Eval || this.AgentLicenseType == EvalTypeEnum.Eval) && Product.RecordCount > 0 && count1 > Product.RecordCount)
                                {
                                    break;
                                }

                            }
                        }
                        // Statistics go on the current sheet right after the last data row, with
                        // no blank row between, and they do not move to a new sheet past
                        // MaxRowsPerSheet.
                        if (statisticsdictionary != null)
                        {
                            foreach (KeyValuePair<string, Nullable<int>> text in statisticsdictionary)
                            {
                                writer.WriteStartElement(new Row { RowIndex = Convert.ToUInt32(rowIndex) });
                                value = "";
                                fulltext = text.Key.ToString();
                                // A null count becomes an empty string, which fails to parse and
                                // is written as an empty text cell.
                                value = text.Value.ToString();

                                // The "Statistics" entry acts as a heading row: its key in column
                                // A and the word "Count" in column B, both with style 1.
                                if (fulltext == "Statistics")
                                {

                                    WriteTextCell((GetCharFromNumber(0) + rowIndex.ToString()), fulltext, ref writer, 1);
                                    WriteTextCell((GetCharFromNumber(1) + rowIndex.ToString()), "Count", ref writer, 1);
                                }
                                else
                                {
                                    // The entry whose key matches the dictionary's last key gets
                                    // styles 11 and 7. All other entries get styles 8 and 12.
                                    if (text.Key == statisticsdictionary.Last().Key)
                                    {
                                        WriteTextCell((GetCharFromNumber(0) + rowIndex.ToString()), fulltext, ref writer, 11);
                                        if (Double.TryParse(value, out number))
                                        {
                                            value = number.ToString();
                                            WriteNumericCell((GetCharFromNumber(1) + rowIndex.ToString()), value, ref writer, 7);
                                        }
                                        else
                                        {
                                            WriteTextCell((GetCharFromNumber(1) + rowIndex.ToString()), value, ref writer, 7);
                                        }
                                    }
                                    else
                                    {
                                        WriteTextCell((GetCharFromNumber(0) + rowIndex.ToString()), fulltext, ref writer, 8);
                                        if (Double.TryParse(value, out number))
                                        {
                                            value = number.ToString();
                                            WriteNumericCell((GetCharFromNumber(1) + rowIndex.ToString()), value, ref writer, 12);
                                        }
                                        else
                                        {
                                            WriteTextCell((GetCharFromNumber(1) + rowIndex.ToString()), value, ref writer, 12);
                                        }
                                    }
                                }
                                writer.WriteEndElement();


                                rowIndex++;
                                // count1 does not change in this loop, so the test gives the same
                                // answer on every pass. If the item loop stopped at the limit,
                                // only the first statistics row is written.
                                if (Product.EvalType != EvalTypeEnum.Eval && this.AgentLicenseType == EvalTypeEnum.Eval)
                                {
                                    if (Product.RecordCount > 0)
                                    {
                                        if (count1 > Product.RecordCount)
                                        {
                                            break;
                                        }
                                    }
                                    else if (count1 > Product.MinRecordCount)
                                    {

                                        break;
                                    }
                                }
                                else if ((Product.EvalType == EvalTypeEnum.Eval || this.AgentLicenseType == EvalTypeEnum.Eval) && Product.RecordCount > 0 && count1 > Product.RecordCount)
                                {
                                    break;
                                }
                            }
                        }

                        // Closes sheetData on the last sheet. Its autofilter must be written after
                        // it.
                        writer.WriteEndElement();
                        if (autofilter != null)
                        {
                            writer.WriteStartElement(autofilter);
                            writer.WriteEndElement();
                        }
                        writer.Close();

                        // The workbook is saved only on this path; the worksheet parts were
                        // already written by their writers.
                        spreadsheetDocument.WorkbookPart.Workbook.Save();
                        spreadsheetDocument.Close();
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateExcelDcuemnt", ex);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateExcelDcuemnt", ex);
            }
        }
    }
}
