/*
 * Writes comparison grids into an existing workbook on disk. Each grid has one row per property
 * that TypeDescriptor reports for T and one column per compared item, and a cell gets style 13
 * when it differs from the first item's value in the same row. UpdateCompareSameSheet rebuilds a
 * named sheet by streaming its XML into a new part, adding the new rows after the last existing
 * row. UpdateCompareDifferentSheet adds a new sheet with a title row, a link back to Summary, an
 * AutoFilter and rows starting at row 4. Both record the first-column cell of their opening row in
 * the shared hyperlinkReferences list, so CompareHyperlinks must run after them to turn those
 * cells into links down column D of another sheet.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Threading;
using System.ComponentModel;
using System.Xml.Linq;
using Pelvera.Windows.Application.Logging;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.SharePoint.Client;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Common;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// To create and update the excel sheet
        /// </summary>
        /// <typeparam name="T">Data collection type</typeparam>
        /// <param name="worksheetName">Name of the Spreadsheet</param>
        /// <param name="sheetId">Id of the Spreadseet</param>
        /// <param name="enumerable">Data that need to be written in the excel - entity's properties and values</param>
        /// <param name="lastIndex">Last row index of the excel</param>
        /// <param name="token">To cancel the Task (opration)</param>
        /// <param name="columnNames">Column names</param>
        /// <param name="RemoveColumnName">Remove the first column in excel</param>
        /// <param name="ServerRelativeUrl">SharePoint Server relative URL of the gridview</param>
        public void UpdateCompareSameSheet<T>(string worksheetName, int sheetId, IEnumerable<T> enumerable, int lastIndex, Action<string> progress = null, CancellationToken token = default(System.Threading.CancellationToken), List<string> columnNames = null, bool RemoveColumnName = false, List<string> ServerRelativeUrl = null)
        {
            // Two catch levels log to the same tag: the outer one covers opening excelFileName
            // (missing or locked file), the inner one covers everything after. Neither rethrows,
            // so a caller cannot tell from the return whether anything was written.
            try
            {
                //Open the file
                using (SpreadsheetDocument doc =
                    SpreadsheetDocument.Open(excelFileName, true))
                {
                    //Get the properties of T entity
                    PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(T));
                    try
                    {
                        // Cancellation is checked only here, before any part is created; once
                        // streaming starts, the method runs to the end.
                        if (token.IsCancellationRequested)
                        {
                            return;
                        }

                        string val = "";
                        int coloumCount = properties.Count;

                        // Column indexes 0 to recordCount are precomputed: index 0 holds the
                        // property label and indexes 1 to recordCount hold one value per item. For
                        // example, 3 items give 4 names.
                        int recordCount = enumerable.Count();
                        int totalColumnCount = recordCount + 1;
                        string[] colNames = new string[totalColumnCount];

                        #region get excel col names
                        int i;
                        for (i = 0; i < totalColumnCount; i++)
                        {
                            colNames[i] = ExcelColumnIndexToName(i);
                        }
                        #endregion

                        int currRow = 0;

                        //Get the current worksheet
                        Sheet theSheet = doc.WorkbookPart.Workbook.Descendants<Sheet>().SingleOrDefault(s => s.Name == worksheetName);
                        // A worksheet name that matches no sheet leaves theSheet null, so the next
                        // line throws and the inner catch logs it.
                        WorkbookPart workbookPart = doc.WorkbookPart;
                        //To open the spread in read mode
                        WorksheetPart origninalWorkSheet = (WorksheetPart)doc.WorkbookPart.GetPartById(theSheet.Id);
                        string origninalSheetId = workbookPart.GetIdOfPart(origninalWorkSheet);

                        //Get the row of the SheetData
                        Row ur = origninalWorkSheet.Worksheet.Descendants<Row>().LastOrDefault();

                        //New currRow, where new data should be added
                        currRow = Convert.ToInt32(ur.RowIndex + lastIndex);
                        // The label cell of the first new row is the link target recorded for
                        // CompareHyperlinks. Example: the last existing row is 12 and lastIndex is
                        // 3, so currRow is 15, and the label cell of row 15 is added. A sheet with
                        // no rows makes ur null above, and the failure is logged.
                        if (RemoveColumnName == false)
                            hyperlinkReferences.Add(ExcelColumnIndexToName(0) + currRow);

                        //Create a sheet in writer mode
                        WorksheetPart newWorkSheet = workbookPart.AddNewPart<WorksheetPart>();
                        // OpenXML parts cannot be edited in place while streaming, so the whole
                        // sheet is copied into this new part and swapped in at the end.
                        string sheetPartId = workbookPart.GetIdOfPart(newWorkSheet);

                        //Create excel reader and writer object
                        OpenXmlReader reader = OpenXmlReader.Create(origninalWorkSheet);
                        OpenXmlWriter writer = OpenXmlWriter.Create(newWorkSheet);
                        double num = 0;
                        long lnumber = 0;
                        // cellColumn is the column index of the next value cell in the current
                        // row. It restarts at 1 for each row, so column 0 stays free for the
                        // label.
                        int cellColumn = 1;
                        String prevValue = "";

                        //Iterate "reader" (corresponds to the Editor sheet)
                        while (reader.Read())
                        {
                            // SheetData gets special handling: its start tag is copied, and its
                            // end tag is the point where the new rows are appended, after every
                            // existing row.
                            if (reader.ElementType == typeof(SheetData))
                            {
                                if (reader.IsStartElement)
                                {
                                    //If the reader encounters an StartElement (Eg. <SheetData>)
                                    //then write this element in the "writer" (corresponds to the Viewer Sheet)
                                    writer.WriteStartElement(reader);

                                }
                                else if (reader.IsEndElement)
                                {
                                    //If the reader encounters an EndElement ( Eg. </SheetData>)
                                    //then write the data we got from the user and write these into "writer" or the Viewer Sheet

                                    //Iterate through the rows
                                    for (int count = 0; count < coloumCount; count++)
                                    {
                                        // For a product whose EvalType is Eval, with RecordCount
                                        // above 0, no rows are written once currRow passes
                                        // RecordCount. With RecordCount 20 and a start at row 18,
                                        // only rows 18 to 20 are written.
                                        if (Product.EvalType == EvalTypeEnum.Eval && Product.RecordCount > 0 && currRow > Product.RecordCount)
                                        {
                                            break;
                                        }

                                        //For each row get the properties of the "T" entity and load it into excel row
                                        PropertyDescriptor property = properties[count];
                                        // XmlConvert.DecodeName turns escapes such as _x0020_ back
                                        // into the characters they encode, so labels and values
                                        // show readable text.
                                        val = property.DisplayName.ToString();
                                        val = XmlConvert.DecodeName(val);
                                        // A property with an empty display name gets no row, and
                                        // currRow does not advance for it, so the next property
                                        // takes that row index.
                                        if (val != "")
                                        {
                                            writer.WriteStartElement(new Row()
                                            {
                                                RowIndex = Convert.ToUInt32(currRow)
                                            });
                                            // When RemoveColumnName is true, no label cell is
                                            // written, but the values still start at column index
                                            // 1, so column 0 stays empty.
                                            if (RemoveColumnName == false)
                                                CreateExcelCells((colNames[0] + currRow), val, ref writer, 1);
                                            cellColumn = 1;

                                            //Iterate through T entity collection, to read entity values
                                            foreach (var entity in enumerable)
                                            {
                                                #region check if the values are present
                                                // The baseline is always the value of the first
                                                // item. It is read again for each item, and a null
                                                // becomes an empty string so that it can be
                                                // compared.
                                                if (properties[property.Name.ToString()].GetValue(enumerable.First()) == null)
                                                    prevValue = "";
                                                else
                                                {
                                                    prevValue = properties[property.Name.ToString()].GetValue(enumerable.First()).ToString();
                                                    prevValue = XmlConvert.DecodeName(prevValue);
                                                }
                                                // A null value from this item becomes an empty
                                                // string, so it still produces a text cell and keeps
                                                // the column position.
                                                if (properties[property.Name.ToString()].GetValue(entity) == null)
                                                    val = "";
                                                else
                                                {
                                                    val = properties[property.Name.ToString()].GetValue(entity).ToString();
                                                    val = XmlConvert.DecodeName(val);
                                                }
                                                #endregion

                                                //Check number of columns are more than 1 and 
                                                //property value if from the second column
                                                if (cellColumn != 1 && prevValue != "" && prevValue != "0")
                                                {
                                                    //compare the from left to right the values in the row 
                                                    if (prevValue != val)
                                                    {
                                                        // This branch is reached only from the second item
                                                        // onward, when the baseline is neither empty nor "0"
                                                        // and this item's value differs from it. Example:
                                                        // baseline "5" and this value "6" give a numeric
                                                        // cell with style 13. Baseline "0" is never
                                                        // highlighted.
                                                        num = 0;
                                                        // The number is written from num, so text that only
                                                        // the long parse accepts is written with the value
                                                        // num holds at that point. double.TryParse reads in
                                                        // the current culture, and the output is always
                                                        // invariant.
                                                        if (double.TryParse(val, out num) || long.TryParse(val, out lnumber))
                                                        {
                                                            // Re-formatting through double normalises the text,
                                                            // for example "007" becomes "7" and "1.50" becomes
                                                            // "1.5", in invariant form.
                                                            val = num.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                                            // Numeric cells are written through
                                                            // CreateExcelNumericCells, and all other text
                                                            // through CreateExcelCells. The last argument is the
                                                            // style index, and 13 marks a difference.
                                                            CreateExcelNumericCells((colNames[cellColumn] + currRow), val, ref writer, 13);

                                                        }
                                                        else
                                                        {
                                                            CreateExcelCells((colNames[cellColumn] + currRow), val, ref writer, 13);

                                                        }
                                                        cellColumn++;
                                                    }
                                                    else
                                                    {
                                                        // The value equals the baseline, so it is written
                                                        // with the default style 0.
                                                        num = 0;
                                                        if (double.TryParse(val, out num) || long.TryParse(val, out lnumber))
                                                        {
                                                            val = num.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                                            CreateExcelNumericCells((colNames[cellColumn] + currRow), val, ref writer, 0);

                                                        }
                                                        else
                                                        {
                                                            CreateExcelCells((colNames[cellColumn] + currRow), val, ref writer, 0);

                                                        }
                                                        cellColumn++;
                                                    }
                                                }
                                                else
                                                {
                                                    // This path covers the first item, and any row whose
                                                    // baseline is empty or "0". Nothing here is
                                                    // compared, so style 0 is used.
                                                    num = 0;
                                                    if (double.TryParse(val, out num) || long.TryParse(val, out lnumber))
                                                    {
                                                        val = num.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                                        CreateExcelNumericCells((colNames[cellColumn] + currRow), val, ref writer, 0);

                                                    }
                                                    else
                                                    {
                                                        CreateExcelCells((colNames[cellColumn] + currRow), val, ref writer, 0);

                                                    }
                                                    cellColumn++;

                                                }

                                                // currRow does not change inside this loop, so each
                                                // break or continue here depends only on the row. A
                                                // break stops adding item cells to this row after
                                                // the current one, but the row is still closed and
                                                // the next property row is still started.
                                                if (Product.EvalType != EvalTypeEnum.Eval && entity1AgentLicenseType == EvalTypeEnum.Eval && entity2AgentLicenseType == EvalTypeEnum.Eval)
                                                {
                                                    // The limit is RecordCount when it is set, and
                                                    // MinRecordCount otherwise. A continue skips the
                                                    // general check at the bottom of the loop for this
                                                    // item.
                                                    if (Product.RecordCount > 0)
                                                    {
                                                        if (currRow > Product.RecordCount)
                                                        {
                                                            break;
                                                        }
                                                        else
                                                        {
                                                            continue;
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (currRow > Product.MinRecordCount)
                                                        {
                                                            break;
                                                        }
                                                        else
                                                        {
                                                            continue;
                                                        }
                                                    }


                                                }

                                                // This has the same limit as the block above, used
                                                // when only the second agent's licence type is Eval.
                                                if (Product.EvalType != EvalTypeEnum.Eval && entity1AgentLicenseType != EvalTypeEnum.Eval && entity2AgentLicenseType == EvalTypeEnum.Eval)
                                                {
                                                    if (Product.RecordCount > 0)
                                                    {
                                                        if (currRow > Product.RecordCount)
                                                        {
                                                            break;
                                                        }
                                                        else
                                                        {
                                                            continue;
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (currRow > Product.MinRecordCount)
                                                        {
                                                            break;
                                                        }
                                                        else
                                                        {
                                                            continue;
                                                        }
                                                    }
                                                }

                                                // This is a general cut-off: any Eval licence,
                                                // together with a positive RecordCount that currRow
                                                // has passed, ends the item loop for this row.
                                                if ((Product.EvalType == EvalTypeEnum.Eval || entity1AgentLicenseType == EvalTypeEnum.Eval || entity2AgentLicenseType == EvalTypeEnum.Eval) && (Product.RecordCount > 0 && currRow > Product.RecordCount))
                                                {
                                                    break;
                                                }

                                            }// end of foreach

                                            // In RemoveColumnName mode, the extra cell shows
                                            // columnNames[0], or "Details" when columnNames is
                                            // null. If columnNames is not null but empty, val
                                            // still holds the last item value written.
                                            if (RemoveColumnName)
                                            {
                                                if (columnNames != null)
                                                {
                                                    if (columnNames.Count > 0)
                                                        val = columnNames[0];
                                                }
                                                else
                                                {
                                                    val = "Details";
                                                }
                                                // The extra cell goes right after the last value
                                                // column, and never before column index 3. Example:
                                                // 2 items leave cellColumn at 3, so it goes to
                                                // column 3. 3 items leave cellColumn at 4, so it
                                                // goes to column 4. This can go past colNames, which
                                                // is why the name is computed directly.
                                                if (cellColumn > 3)
                                                    CreateExcelCells(ExcelColumnIndexToName(cellColumn) + currRow, val,
                                                    ref writer, 3);
                                                else
                                                    CreateExcelCells(ExcelColumnIndexToName(3) + currRow, val, ref writer, 3);
                                            }

                                            // currRow is advanced before the row is closed, so the
                                            // next property gets the next row index.
                                            currRow++;
                                            writer.WriteEndElement();  //</Row>
                                        }
                                    }
                                    // This closes SheetData after the appended rows, so the new
                                    // rows stay inside it.
                                    writer.WriteEndElement();
                                }
                            }
                            else
                            {
                                // A Cell is copied whole with LoadCurrentElement, which also moves
                                // the reader past its children, so its value and formula are not
                                // visited as separate elements.
                                if (reader.ElementType == typeof(Cell))
                                {
                                    if (reader.IsStartElement)
                                    {
                                        writer.WriteElement(reader.LoadCurrentElement());
                                    }
                                }
                                else
                                {
                                    // Every other element, such as Row, Worksheet or Columns, is
                                    // copied by mirroring its start and end tags. This keeps the
                                    // original nesting and attributes.
                                    if (reader.IsStartElement)
                                    {
                                        writer.WriteStartElement(reader);
                                    }
                                    else
                                    {
                                        if (reader.IsEndElement)
                                        {
                                            writer.WriteEndElement();
                                        }
                                    }

                                }

                            }
                        }

                        //Close both the reader and writer objects
                        reader.Close();
                        // The writer must be closed before the Sheet entry is repointed, so that
                        // the new part holds complete XML.
                        writer.Close();

                        // The Sheet entry is repointed to the new part before the old part is
                        // deleted, so that the workbook never refers to a removed relationship.
                        Sheet theViewerSheet = doc.WorkbookPart.Workbook.Descendants<Sheet>().Where(
                             s => s.Id.Value.Equals(origninalSheetId)).First();
                        //Edit the new viewer worksheet and save it
                        theViewerSheet.Id.Value = sheetPartId;


                        //Delete the old worksheet
                        workbookPart.DeletePart(origninalWorkSheet);
                    }
                    catch (Exception ex)
                    {
                        // Errors after the document is open, such as a missing sheet or an empty
                        // sheet, are logged here. In that case the original part is not deleted.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "UpdateSameExcelDocument", ex);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "UpdateSameExcelDocument", ex);
            }
        }


        /// <summary>
        /// To compare the hyperlinks
        /// </summary>
        /// <param name="worksheetName">Name of the Spreadsheet</param>
        public void CompareHyperlinks(string worksheetName, string hyperlinkSheetName)
        {

            //Open the file
            using (SpreadsheetDocument spreadSheet = SpreadsheetDocument.Open(excelFileName, true))
            {

                //Gets the worksheet
                Sheet theSheet = spreadSheet.WorkbookPart.Workbook.Descendants<Sheet>().SingleOrDefault(s => s.Name == worksheetName);
                // Opens excelFileName for editing and adds one internal link per entry in
                // hyperlinkReferences to the sheet named worksheetName. The document is saved even
                // when no sheet matches the name.
                WorkbookPart workbookPart = spreadSheet.WorkbookPart;

                if (theSheet != null)
                {
                    // No sheet with that name means nothing is added, but the workbook is still
                    // saved and closed below.
                    WorksheetPart origninalWorkSheet = (WorksheetPart)spreadSheet.WorkbookPart.GetPartById(theSheet.Id);

                    Hyperlinks hyperlink = (Hyperlinks)origninalWorkSheet.Worksheet.GetFirstChild<Hyperlinks>();

                    // The link cells fill column D from row 4 downward, one row per recorded
                    // reference, in the order the update methods recorded them.
                    int cellRowNumber = 4;

                    //Check if the WorkSheet has an Hyperlink already, if not the create a new Hyperlink
                    if (hyperlink == null)
                    {
                        hyperlink = new Hyperlinks();
                        // Excel requires worksheet children in a fixed order, with hyperlinks
                        // after mergeCells, which come after autoFilter, which comes after
                        // sheetData. The new element therefore goes after the latest of these that
                        // exists.
                        OpenXmlElement prior = (OpenXmlElement)origninalWorkSheet.Worksheet.GetFirstChild<MergeCells>() ?? (OpenXmlElement)origninalWorkSheet.Worksheet.GetFirstChild<AutoFilter>() ?? origninalWorkSheet.Worksheet.GetFirstChild<SheetData>();
                        origninalWorkSheet.Worksheet.InsertAfter(hyperlink, prior);
                    }

                    //Create a hyperlink for each stored reference
                    foreach (string val in hyperlinkReferences)
                    {
                        Hyperlink hyperlinkSummary = new Hyperlink();
                        // Link n (counting from 0) goes on cell D(4+n). No check is made here that
                        // the cell holds any text.
                        hyperlinkSummary.Reference = "D" + cellRowNumber;
                        // A sheet name containing a space must be quoted in a location. Example:
                        // "Compare Lists" with target "A15" gives "'Compare Lists'!A15", and
                        // "Summary" gives "Summary!A15". A space is the only character checked
                        // for.
                        if (hyperlinkSheetName.Contains(' '))
                            hyperlinkSummary.Location = "'" + hyperlinkSheetName + "'!" + val;
                        else
                            hyperlinkSummary.Location = hyperlinkSheetName + "!" + val;
                        // hyperlinkReferences is read here but not cleared, so a second call adds
                        // the same links again on the following rows.
                        hyperlink.Append(hyperlinkSummary);
                        cellRowNumber++;
                    }
                }

                // A Hyperlinks element created here is attached to the worksheet, so its links
                // reach the file along with links added to an existing element.
                spreadSheet.WorkbookPart.Workbook.Save();

                //Close the document handle
                spreadSheet.Close();
            }

        }

        /// <summary>
        /// To create and update the excel sheet of different sheet
        /// </summary>
        /// <typeparam name="T">Data collection type</typeparam>
        /// <param name="worksheetName">Name of the Spreadsheet</param>
        /// <param name="sheetId">Id of the Spreadseet</param>
        /// <param name="enumerable">Data that need to be written in the excel - entity's properties and values</param>
        /// <param name="sheetType">Type of excel sheet</param>
        /// <param name="token">To cancel the Task (opration)</param>
        /// <param name="columnNames">Column names</param>
        /// <param name="RemoveColumnName">Remove the first column in excel</param>
        /// <param name="ServerRelativeUrl">SharePoint Server relative URL of the gridview</param>
        public void UpdateCompareDifferentSheet<T>(string worksheetName, int sheetId, IEnumerable<T> enumerable, SheetType sheetType, Action<string> progress = null, CancellationToken token = default(System.Threading.CancellationToken), List<string> columnNames = null, bool RemoveColumnName = false, List<string> ServerRelativeUrl = null)
        {
            // Both catch blocks log to the same tag and swallow the exception, as in the
            // same-sheet method.
            try
            {
                //Open the file
                using (SpreadsheetDocument doc =
                    SpreadsheetDocument.Open(excelFileName, true))
                {

                    //Get the properties of T entity
                    PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(T));
                    try
                    {
                        // The optional progress callback gets a start message here and "...Done"
                        // after the rows are written.
                        if (progress != null)
                        {
                            progress("Creating WorkSheet for " + worksheetName);
                        }

                        // This check runs before any part is added, so a cancelled call leaves the
                        // workbook unchanged. A second check follows once the AutoFilter has been
                        // prepared.
                        if (token.IsCancellationRequested)
                        {
                            return;
                        }

                        string val = "";
                        int coloumCount = properties.Count;

                        // Here too, colNames holds the label column plus one column per item.
                        int recordCount = enumerable.Count();
                        int totalColumnCount = recordCount + 1;
                        string[] colNames = new string[totalColumnCount];

                        #region get excel col names
                        int i;
                        for (i = 0; i < totalColumnCount; i++)
                        {
                            colNames[i] = ExcelColumnIndexToName(i);
                        }
                        #endregion
                        Hyperlinks hyperlinkSummary = null;
                        WorksheetPart newWorkSheet = null;
                        // Only the DifferentSheet type creates a worksheet part and its Sheet
                        // entry. newWorkSheet stays null for any other type, and the writer below
                        // is created from it.
                        if (sheetType == SheetType.DifferentSheet)
                        {
                            //Create a new WorkSheet with the supplied name 
                            newWorkSheet = doc.WorkbookPart.AddNewPart<WorksheetPart>();
                            // The new Sheet uses the caller's sheetId and name. Nothing here
                            // checks that either is unique in the workbook.
                            Sheets sheets = doc.WorkbookPart.Workbook.Sheets;

                            //Create a new sheet
                            Sheet sheet = new Sheet()
                            {
                                Id = doc.WorkbookPart.GetIdOfPart(newWorkSheet),
                                SheetId = (uint)sheetId,
                                Name = worksheetName
                            };

                            // Add a new Sheet to the WorkBook
                            sheets.Append(sheet);
                        }
                        // Data rows start at row 4 on a new sheet, leaving rows 2 and 3 empty
                        // under the title row. Row indexes must ascend, and row 1 is written
                        // first.
                        int currRow = (sheetType == SheetType.DifferentSheet) ? 4 : 0;

                        //Open the worksheet in a writer                
                        OpenXmlWriter writer = OpenXmlWriter.Create(newWorkSheet);
                        // The worksheet is written from scratch in schema order: Columns, then
                        // SheetData, then AutoFilter, then Hyperlinks.
                        if (sheetType == SheetType.DifferentSheet)
                        {
                            writer.WriteStartElement(new Worksheet());
                            writer.WriteStartElement(new Columns());
                            List<OpenXmlAttribute> attrs = new List<OpenXmlAttribute>();
                            attrs.Add(new OpenXmlAttribute("min", null, "1"));
                            // A single Column spans indexes 1 to totalColumnCount with width 35,
                            // so the label column and every item column get the same width.
                            attrs.Add(new OpenXmlAttribute("max", null, totalColumnCount.ToString()));
                            attrs.Add(new OpenXmlAttribute("width", null, "35"));
                            attrs.Add(new OpenXmlAttribute("bestfit", null, "1"));

                            writer.WriteStartElement(new Column(), attrs);
                            writer.WriteEndElement();
                            writer.WriteEndElement();

                            writer.WriteStartElement(new SheetData());  //Opening the sheet data element
                            writer.WriteStartElement(new Row() { RowIndex = 1 });

                            #region Details header
                            val = worksheetName;
                            // The title cell holds the worksheet name with style 5.
                            CreateExcelCells(ExcelColumnIndexToName(0) + 1, val, ref writer, 5);
                            #endregion

                            // The back link shares row 1 with the title.

                            #region back to summary header
                            val = "(Go back to Summary)";
                            // The back-link text gets style 3, the same style used for the Details
                            // link cells.
                            CreateExcelCells(ExcelColumnIndexToName(1) + 1, val, ref writer, 3);
                            writer.WriteEndElement();
                            #endregion

                            // add "go back to summary" link
                            hyperlinkSummary = new Hyperlinks();
                            // This Hyperlinks element is kept and written only after SheetData and
                            // the AutoFilter, because links must follow them in the worksheet.
                            DocumentFormat.OpenXml.Spreadsheet.Hyperlink hyperlinkGoBackToSum = new DocumentFormat.OpenXml.Spreadsheet.Hyperlink();
                            hyperlinkGoBackToSum.Reference = "B1";
                            hyperlinkGoBackToSum.Location = "Summary!A1";
                            hyperlinkSummary.Append(hyperlinkGoBackToSum);
                        }

                        Double num = 0;
                        Int64 lnumber = 0;
                        int r = 1;
                        String prevValue = "";

                        // The AutoFilter stays null if enumerable is null, and then none is
                        // written.
                        AutoFilter af = null;
                        //Iterate through T entity collection
                        if (enumerable != null)
                        {
                            int tempRowNumbre = currRow;
                            if (RemoveColumnName == false)
                            {
                                hyperlinkReferences.Add(ExcelColumnIndexToName(0) + currRow);
                                // The filter covers the first data row, from the label column to
                                // the last item column. Example: 3 items at row 4 give
                                // colNames[0]+"4" through ExcelColumnIndexToName(3)+"4". This
                                // row's label cell is also recorded for CompareHyperlinks.
                                af = new AutoFilter() { Reference = colNames.First().ToString() + tempRowNumbre + ":" + ExcelColumnIndexToName(recordCount) + tempRowNumbre };
                            }
                            else
                            {
                                // Without the label column, the filter starts at the first item
                                // column.
                                af = new AutoFilter() { Reference = ExcelColumnIndexToName(1) + tempRowNumbre + ":" + ExcelColumnIndexToName(recordCount) + tempRowNumbre };
                            }

                            if (token.IsCancellationRequested)
                            {
                                return;
                            }

                            //Iterate through the rows
                            for (int count = 0; count < coloumCount; count++)
                            {
                                // Unlike the same-sheet method, a row is written for every
                                // property, even one with an empty display name.
                                writer.WriteStartElement(new Row() { RowIndex = (uint)currRow });

                                //For each row get the properties of the "T" entity and load it into excel row
                                PropertyDescriptor property = properties[count];
                                val = property.DisplayName.ToString();
                                val = XmlConvert.DecodeName(val);
                                if (RemoveColumnName == false)
                                    CreateExcelCells((colNames[0] + currRow), val, ref writer, 1);
                                // r plays the role of cellColumn: it is the index of the next
                                // value column, restarting at 1 on each row.
                                r = 1;

                                //Iterate through T entity collection, to read entity values
                                foreach (var ent in enumerable)
                                {
                                    #region check if the values are present
                                    // The baseline comparison works as in the same-sheet method:
                                    // the first item's value, with null treated as empty.
                                    if (properties[property.Name.ToString()].GetValue(enumerable.First()) == null)
                                        prevValue = "";
                                    else
                                    {
                                        prevValue = properties[property.Name.ToString()].GetValue(enumerable.First()).ToString();
                                        prevValue = XmlConvert.DecodeName(prevValue);
                                    }
                                    if (properties[property.Name.ToString()].GetValue(ent) == null)
                                        val = "";
                                    else
                                    {
                                        val = properties[property.Name.ToString()].GetValue(ent).ToString();
                                        val = XmlConvert.DecodeName(val);
                                    }
                                    #endregion

                                    //Check number of columns are more than 1 and
                                    //not the first Entity
                                    if (r != 1 && prevValue != "" && prevValue != "0")
                                    {
                                        //compare the from left to right the values in the row 
                                        if (prevValue != val)
                                        {
                                            // The value differs from a non-empty, non-"0"
                                            // baseline, so it gets style 13. The number is
                                            // normalised through num, as in the same-sheet method.
                                            num = 0;
                                            if (double.TryParse(val, out num) || Int64.TryParse(val, out lnumber))
                                            {
                                                val = num.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                                CreateExcelNumericCells((colNames[r] + currRow), val, ref writer, 13);

                                            }
                                            else
                                            {
                                                CreateExcelCells((colNames[r] + currRow), val, ref writer, 13);

                                            }
                                            r++;
                                        }
                                        else
                                        {
                                            // The value matches the baseline, so it keeps the
                                            // default style 0.
                                            num = 0;
                                            if (double.TryParse(val, out num) || Int64.TryParse(val, out lnumber))
                                            {
                                                val = num.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                                CreateExcelNumericCells((colNames[r] + currRow), val, ref writer, 0);

                                            }
                                            else
                                            {
                                                CreateExcelCells((colNames[r] + currRow), val, ref writer, 0);

                                            }
                                            r++;
                                        }
                                    }
                                    else
                                    {
                                        // The first item, and rows whose baseline is empty or "0",
                                        // get style 0 without any comparison.
                                        num = 0;
                                        if (double.TryParse(val, out num) || Int64.TryParse(val, out lnumber))
                                        {
                                            val = num.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                            CreateExcelNumericCells((colNames[r] + currRow), val, ref writer, 0);

                                        }
                                        else
                                        {
                                            CreateExcelCells((colNames[r] + currRow), val, ref writer, 0);

                                        }
                                        r++;

                                    }

                                } // end of foreach

                                // The extra cell text is chosen as in the same-sheet method. Here,
                                // however, it always goes to column index 3, whatever number of
                                // item columns r reached.
                                if (RemoveColumnName)
                                {
                                    if (columnNames != null)
                                    {
                                        if (columnNames.Count > 0)
                                            val = columnNames[0];
                                    }
                                    else
                                    {
                                        val = "Details";
                                    }
                                    CreateExcelCells(ExcelColumnIndexToName(3) + currRow, val, ref writer, 3);
                                }
                                // The row is already complete when these checks run, so the limits
                                // below decide whether any further property rows are written.
                                currRow++;
                                writer.WriteEndElement();  //</Row>

                                // Each break here stops all further rows. Example: RecordCount 10
                                // with a start at row 4 writes rows 4 to 10, because currRow
                                // reaches 11 after row 10. A continue skips the general check at
                                // the bottom for that row.
                                if (Product.EvalType != EvalTypeEnum.Eval && entity1AgentLicenseType == EvalTypeEnum.Eval && entity2AgentLicenseType == EvalTypeEnum.Eval)
                                {
                                    if (Product.RecordCount > 0)
                                    {
                                        if (currRow > Product.RecordCount)
                                        {
                                            break;
                                        }
                                        else
                                        {
                                            continue;
                                        }
                                    }
                                    else
                                    {
                                        // When RecordCount is not positive, MinRecordCount is the
                                        // limit instead.
                                        if (currRow > Product.MinRecordCount)
                                        {
                                            break;
                                        }
                                        else
                                        {
                                            continue;
                                        }
                                    }


                                }

                                // This has the same limit as the block above, used when only the
                                // second agent's licence type is Eval.
                                if (Product.EvalType != EvalTypeEnum.Eval && entity1AgentLicenseType != EvalTypeEnum.Eval && entity2AgentLicenseType == EvalTypeEnum.Eval)
                                {
                                    if (Product.RecordCount > 0)
                                    {
                                        if (currRow > Product.RecordCount)
                                        {
                                            break;
                                        }
                                        else
                                        {
                                            continue;
                                        }
                                    }
                                    else
                                    {
                                        if (currRow > Product.MinRecordCount)
                                        {
                                            break;
                                        }
                                        else
                                        {
                                            continue;
                                        }
                                    }
                                }

                                // This is a general cut-off: any Eval licence with a positive
                                // RecordCount that currRow has passed stops further rows.
                                if ((Product.EvalType == EvalTypeEnum.Eval || entity1AgentLicenseType == EvalTypeEnum.Eval || entity2AgentLicenseType == EvalTypeEnum.Eval) && (Product.RecordCount > 0 && currRow > Product.RecordCount))
                                {
                                    break;
                                }
                            } //end of for loop
                        }// end of null check

                        if (progress != null)
                        {
                            progress("...Done\n");
                        }

                        // SheetData must be closed before the AutoFilter and Hyperlinks elements,
                        // which follow it in the worksheet.
                        writer.WriteEndElement();   //</SheetData>

                        if (af != null)
                        {
                            writer.WriteStartElement(af);
                            writer.WriteEndElement();
                        }

                        // Only the DifferentSheet path sets hyperlinkSummary, so only new sheets
                        // get the back link.
                        if (hyperlinkSummary != null)
                            writer.WriteElement(hyperlinkSummary);

                        writer.Close();

                        // Saving the workbook part writes the new Sheet entry. The worksheet
                        // content was streamed directly into its part by the writer.
                        doc.WorkbookPart.Workbook.Save();

                        //Close the document handle
                        doc.Close();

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
