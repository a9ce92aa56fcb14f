/*
 * Appends one new worksheet to an existing workbook file and fills it from a sequence of objects,
 * with one column per property of the element type and one row per object. The public method opens
 * the file and adds the new part to the workbook's sheet list. It then streams the sheet with an
 * OpenXmlWriter: a title row, a header row at row 4, the data rows, an auto-filter over the
 * written range, and a link from B1 back to the Summary sheet. IsPlainNumber decides, cell by
 * cell, whether a value is written as a number or as text. The workbook is saved and closed even
 * when writing stops early, and errors go to the error log instead of reaching the caller.
 */
using System.Linq;
using System;
using System.Collections.Generic;
using System.Xml;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.IO;
using System.Threading;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Compare.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// The sheetId goes unchanged into the new Sheet entry. The header row is taken from the
        /// property display names of T.
        /// </summary>
        public void UpdateExcelDifferentSheet<T>(string worksheetName, IEnumerable<T> enumerable, int sheetId, [Optional] CancellationToken token, Action<string> progress, [Optional] List<string> columnNames)
        {
            try
            {
                using (SpreadsheetDocument xlDoc = SpreadsheetDocument.Open(excelFileName, true))
                {
                    // The order of these descriptors sets the column order for both the header and
                    // the data rows, so props[j] always belongs with ColumnNames[j].
                    PropertyDescriptorCollection props = System.ComponentModel.TypeDescriptor.GetProperties(typeof(T));
                    try
                    {
                        if (progress != null) progress("Creating WorkSheet for " + worksheetName);

                        // This check runs before any part is added, so cancelling here leaves the
                        // workbook without the new sheet, although the finally block still saves
                        // it.
                        if (token.IsCancellationRequested)
                            return;

                        // The new part is linked to the workbook through its relationship id. The
                        // Sheet entry below is what makes it appear under worksheetName.
                        WorksheetPart worksheetPart = xlDoc.WorkbookPart.AddNewPart<WorksheetPart>();

                        Sheets sheets = xlDoc.WorkbookPart.Workbook.Sheets;
                        Sheet sheet = new Sheet() { Id = xlDoc.WorkbookPart.GetIdOfPart(worksheetPart), SheetId = (UInt32)sheetId, Name = worksheetName };
                        sheets.Append(sheet);

                        string cellValue = "";
                        int ColumnCount = props.Count;
                        string[] ColumnNames = new string[ColumnCount];
                        // Each ColumnNames[j] is joined with a row number to build the cell
                        // references for property j in the header and data rows.
                        for (int j = 0; j < ColumnCount; j++)
                        {
                            ColumnNames[j] = ExcelColumnFromNumber(j);
                        }


                        OpenXmlWriter writer = OpenXmlWriter.Create(worksheetPart);

                        AutoFilter autoFilter = new AutoFilter();
                        // The filter range starts at header row 4; its last row is set once the
                        // data rows have been written.
                        autoFilter.Reference = ColumnNames.First().ToString() + 4 + ":" + ColumnNames.Last().ToString() + "20";
                        writer.WriteStartElement(new Worksheet());

                        // One column definition covers the first two columns (min 1, max 2) and
                        // sets both to width 35, which fits the title and back-link cells in row
                        // 1.
                        writer.WriteStartElement(new Columns());
                        List<OpenXmlAttribute> attributes = new List<OpenXmlAttribute>();
                        attributes.Add(new OpenXmlAttribute("min", null, "1"));
                        attributes.Add(new OpenXmlAttribute("max", null, "2"));
                        attributes.Add(new OpenXmlAttribute("width", null, "35"));
                        writer.WriteStartElement(new Column(), attributes);
                        writer.WriteEndElement();
                        writer.WriteEndElement();

                        writer.WriteStartElement(new SheetData());

                        if (progress != null) progress("...Done\n");
                        // Row 1 holds the sheet name in the first column and the back-link text in
                        // the second. Rows 2 and 3 stay empty.
                        writer.WriteStartElement(new Row { RowIndex = 1 });
                        cellValue = worksheetName;
                        ConstructCell(ExcelColumnFromNumber(0) + 1, cellValue, ref writer, 5); //Styling https://msdn.microsoft.com/en-us/library/office/ff536043.aspx

                        cellValue = "(Go back to Summary)";
                        ConstructCell(ExcelColumnFromNumber(1) + 1, cellValue, ref writer, 3); //Styling https://msdn.microsoft.com/en-us/library/office/ff536043.aspx
                        writer.WriteEndElement();

                        // The hyperlink is built now but written only after SheetData and the
                        // auto-filter, because the worksheet schema places hyperlinks after those
                        // elements.
                        Hyperlinks hls = new Hyperlinks();
                        Hyperlink hl = new Hyperlink();
                        hl.Reference = "B1";
                        hl.Location = "Summary!A1";
                        hls.Append(hl);

                        //Filling Rows
                        int rowNum = 4;
                        double doubleVal = 0.0;
                        // longVal is not read; every number cell is written from
                        // doubleVal.
                        long longVal = 0;
                        if (progress != null) progress("Exporting WorkSheet for " + worksheetName);
                        int excelDataCount = 0;
                        // The header row is written on the first item, so an empty sequence gives
                        // a sheet with only row 1 and no header.
                        foreach (var item in enumerable)
                        {
                            if (token.IsCancellationRequested)
                            {
                                // On cancellation the writer is closed here, and the finally block
                                // still saves the workbook with the rows written so far.
                                writer.WriteEndElement();//SheetData
                                writer.Close();
                                return;
                            }
                            PropertyDescriptor descriptor1;
                            // Writing the header moves rowNum to 5, so the same first item also
                            // falls into the data branch below in the same pass.
                            if (rowNum == 4)
                            {
                                writer.WriteStartElement(new Row { RowIndex = (uint)rowNum });//Adding Column Header
                                for (int j = 0; j < ColumnCount; j++)
                                {
                                    descriptor1 = props[j];
                                    cellValue = descriptor1.DisplayName.ToString();
                                    // DecodeName turns escape sequences of the form _xHHHH_ back
                                    // into the characters they stand for.
                                    cellValue = XmlConvert.DecodeName(cellValue);
                                    ConstructCell(ColumnNames[j] + rowNum.ToString(), cellValue, ref writer, 1); //Styling https://msdn.microsoft.com/en-us/library/office/ff536043.aspx
                                }
                                rowNum++;
                                writer.WriteEndElement();//Column header row
                            }
                            if (rowNum > 4)
                            {
                                writer.WriteStartElement(new Row { RowIndex = (uint)rowNum });
                                for (int colNum = 0; colNum < ColumnCount; colNum++)
                                {
                                    descriptor1 = props[colNum];
                                    // The descriptor is looked up again by its own name, which
                                    // gives the same property, so GetValue runs twice when the
                                    // value is not null.
                                    if (props[descriptor1.Name.ToString()].GetValue(item) == null)
                                        cellValue = "";
                                    else
                                    {
                                        // ToString uses the current culture, and the TryParse
                                        // inside IsPlainNumber uses it too, so a value such as 1.5
                                        // shown as "1,5" under a comma culture still parses.
                                        cellValue = props[descriptor1.Name.ToString()].GetValue(item).ToString();
                                        cellValue = XmlConvert.DecodeName(cellValue);
                                    }
                                    doubleVal = 0;
                                    // Only finite values without leading zeros become number
                                    // cells, written with the invariant culture.
                                    if (IsPlainNumber(cellValue, out doubleVal))
                                    {
                                        // The round-trip "R" format with the invariant culture
                                        // keeps full precision and uses a dot as the decimal
                                        // separator, so "1,5" from a comma culture is stored as
                                        // "1.5".
                                        cellValue = doubleVal.ToString("R", CultureInfo.InvariantCulture);
                                        cellValue = XmlConvert.DecodeName(cellValue);
                                        ConstructNumberCell(ColumnNames[colNum] + rowNum.ToString(), cellValue, ref writer, 0);//Styling https://msdn.microsoft.com/en-us/library/office/ff536043.aspx
                                    }
                                    else
                                        ConstructCell(ColumnNames[colNum] + rowNum.ToString(), cellValue, ref writer, 0);//Styling https://msdn.microsoft.com/en-us/library/office/ff536043.aspx
                                }
                                rowNum++;
                                excelDataCount++;
                                writer.WriteEndElement();

                                // Output is limited only in evaluation mode with a positive
                                // RecordCount. The check runs after a row is written, so the loop
                                // stops once excelDataCount passes RecordCount.
                                if (Product.EvalType == EvalTypeEnum.Eval && Product.RecordCount > 0)
                                {
                                    if (excelDataCount > Product.RecordCount) break;
                                }
                            }
                        }
                        if (progress != null) progress("...Done\n");

                        // This closes SheetData. The filter range then runs from the header row to
                        // the last data row: with three items, rows 4 to 7 are written, rowNum
                        // ends at 8 and the range ends at row 7; with no items, Math.Max keeps it
                        // at row 4.
                        writer.WriteEndElement();
                        autoFilter.Reference = ColumnNames.First().ToString() + 4 + ":" + ColumnNames.Last().ToString() + Math.Max(4, rowNum - 1);
                        writer.WriteStartElement(autoFilter);
                        writer.WriteEndElement();
                        writer.WriteElement(hls);
                        writer.Close();
                    }
                    catch (Exception)
                    {
                        // Rethrowing lets the finally block save first, and the outer catch then
                        // logs the message.
                        throw;
                    }
                    finally
                    {
                        // Saving runs on success, cancellation and caught exceptions alike; the
                        // inner catch passes errors on to the outer catch after this point.
                        xlDoc.WorkbookPart.Workbook.Save();
                        // Save and Close run inside the using block, so a failure here also
                        // reaches the outer catch.
                        xlDoc.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors from opening the file, writing the sheet, or the save and close reach this log.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("XlsxExporter", "UpdateExcelDifferentSheet", ex.Message);
            }
        }

        /// <summary>
        /// A number is anything double.TryParse reads under the current culture, except NaN,
        /// infinity, and values whose digits begin with a zero followed by another digit. So "0.5"
        /// and "-0" pass, while "007" and "-01" stay text, which keeps codes with leading zeros
        /// intact.
        /// </summary>
        private static bool IsPlainNumber(string text, out double value)
        {
            if (!double.TryParse(text, out value) || double.IsNaN(value) || double.IsInfinity(value))
                return false;
            // Trimming the whitespace and leading signs lets the zero check look at the first
            // digit, so " -012" is treated the same as "012".
            string digits = text.Trim().TrimStart('-', '+');
            return !(digits.Length > 1 && digits[0] == '0' && char.IsDigit(digits[1]));
        }
    }
}
