/*
 * Builds and edits the workbook at excelFileName with the OpenXML SDK: it writes typed cells
 * through a streaming writer, turns object lists into plain or transposed DataTables, puts a logo
 * picture on the first worksheet, and adds hyperlinks from that worksheet to other sheets. Each
 * logo or link method opens the workbook file, changes only the first worksheet part, saves and
 * closes it. For the logo, the image goes from a PNG file to bytes to a stream, then into an image
 * part tied by relationship ids to a drawings part and its anchor XML. The link methods collect
 * Hyperlink elements and pass them to AppendHomeHyperlinks. Any exception is logged or discarded
 * rather than thrown to the caller.
 */
using DocumentFormat.OpenXml;
using Drawing = DocumentFormat.OpenXml.Drawing;
using Spreadsheet = DocumentFormat.OpenXml.Drawing.Spreadsheet;
using DocumentFormat.OpenXml.Office2010.Drawing;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.Windows.Application.Logging;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        #region Private Methods
        /// <summary>
        /// Maps a zero-based column index to letters: 0 gives "A", 25 gives "Z", 26 gives "AA", and
        /// 27 gives first 'A'+1-1='A' and second 'A'+1='B', so "AB". Only one or two letters are
        /// built, so the meaningful range is 0 through 701 ("ZZ"). After an exception is logged,
        /// the empty initial value is returned.
        /// </summary>
        private string GetExcelColumnName(int columnNumber)
        {
            string columnName = "";
            try
            {
                if (columnNumber < 26)
                {
                    return ((char)('A' + columnNumber)).ToString();
                }
                char first = (char)('A' + columnNumber / 26 - 1);
                char second = (char)('A' + columnNumber % 26);
                columnName = string.Format("{0}{1}", first, second);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("XlsxExporter", "GetExcelColumnName", ex.Message);
            }
            return columnName;
        }
        #endregion

        #region ReportWriter
        /// <summary>
        /// Writes one whole c element with a cell reference such as "B3", the given text as its
        /// value and j as the index into the stylesheet's cell formats. It must be called while the
        /// writer is inside a row element of the sheet data.
        /// </summary>
        static void WriteStringCell(string cr, string value, ref OpenXmlWriter writer, int j)
        {
            Cell rcell = new DocumentFormat.OpenXml.Spreadsheet.Cell();
            rcell.CellValue = new CellValue(value);
            rcell.CellReference = cr;
            rcell.DataType = CellValues.String;
            rcell.StyleIndex = (uint)j;
            writer.WriteElement(rcell);
        }
        /// <summary>
        /// The value is stored as written, so it must be numeric text in the invariant format Excel
        /// reads, for example "12.5".
        /// </summary>
        static void WriteNumberCell(string cr, string value, ref OpenXmlWriter writer, int j)
        {
            Cell rcell = new DocumentFormat.OpenXml.Spreadsheet.Cell();
            rcell.CellValue = new CellValue(value);
            rcell.CellReference = cr;
            rcell.DataType = CellValues.Number;
            rcell.StyleIndex = (uint)j;
            writer.WriteElement(rcell);

        }
        /// <summary>
        /// With the Date data type the stored text is read as an ISO 8601 date, so value should be
        /// in that form rather than a serial number.
        /// </summary>
        static void WriteDateCell(string cr, string value, ref OpenXmlWriter writer, int j)
        {
            Cell rcell = new DocumentFormat.OpenXml.Spreadsheet.Cell();
            rcell.CellValue = new CellValue(value);
            rcell.CellReference = cr;
            rcell.DataType = CellValues.Date;
            rcell.StyleIndex = (uint)j;
            writer.WriteElement(rcell);
        }
        /// <summary>
        /// Boolean cells take "1" for true and "0" for false as their value text.
        /// </summary>
        static void WriteBooleanCell(string cr, string value, ref OpenXmlWriter writer, int j)
        {
            Cell rcell = new DocumentFormat.OpenXml.Spreadsheet.Cell();
            rcell.CellValue = new CellValue(value);
            rcell.CellReference = cr;
            rcell.DataType = CellValues.Boolean;
            rcell.StyleIndex = (uint)j;
            writer.WriteElement(rcell);
        }
        #endregion


        /// <summary>
        /// Turns each property of T into a row and each item into a column. With firstColumn set,
        /// output column 0 is named after that property, and each item gets a column named by its
        /// firstColumn value; with more than one item a running suffix is added, so two items named
        /// "Web" give "Web(1)" and "Web(2)" and the column names stay distinct. Without firstColumn
        /// the columns are "Property" and "Value", which holds one item's values. After a logged
        /// exception, the rows built so far are returned.
        /// </summary>
        public DataTable GenerateTransposedTable<T>(List<T> data, [Optional]string firstColumn )
        {
            DataTable inputTable = ConvertToDataTable(data);

            DataTable outputTable = new DataTable();
            try
            {
                string name = string.Empty;
                if (!string.IsNullOrEmpty(firstColumn))
                {
                    // The indexer looks the column up by name, so firstColumn must match a
                    // property's DisplayName as ConvertToDataTable names the columns.
                    outputTable.Columns.Add(inputTable.Columns[firstColumn].ColumnName.ToString());
                    int j = 1;
                    foreach (DataRow inputRow in inputTable.Rows)
                    {
                        if (inputTable.Rows.Count  > 1 )
                        {
                            name = string.Format("{0}({1})", inputRow[firstColumn].ToString(), j);
                            j++;
                        }
                        else
                            name = inputRow[firstColumn].ToString();
                        outputTable.Columns.Add(name);
                    }
                }
                else
                {
                    outputTable.Columns.Add("Property");
                    outputTable.Columns.Add("Value");
                }
                // The firstColumn property also comes out as its own row, holding the same values
                // as the column names.
                for (int i = 0; i <= (inputTable.Columns.Count - 1); i++)
                {
                    DataRow newRow = outputTable.NewRow();
                    // Cell 0 of each row holds the property name, and the item in input row j
                    // lands in column j + 1.
                    newRow[0] = inputTable.Columns[i].ColumnName.ToString();
                    for (int j = 0; j <= (inputTable.Rows.Count - 1); j++)
                    {
                        string colValue = inputTable.Rows[j][i].ToString();

                        newRow[j + 1] = colValue;
                    }
                    outputTable.Rows.Add(newRow);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryViewerForm", "GenerateTransposedTable", ex);
            }
            return outputTable;
        }

        /// <summary>
        /// Columns follow the order and DisplayName of the properties TypeDescriptor reports for T.
        /// Each column is typed with the property's type, or its underlying type when that type is
        /// nullable. An empty list gives a table with columns
        /// and no rows.
        /// </summary>
        public DataTable ConvertToDataTable<T>(List<T> data)
        {
            DataTable table = new DataTable();
            try
            { 
                // The same descriptor collection sets both the column order and the order values
                // are read in, so each value lines up with its column.
                PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(T));
                for (int i = 0; i < properties.Count; i++)
                {
                    PropertyDescriptor property = properties[i];
                    table.Columns.Add(property.DisplayName, Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType);
                }
                // One array is reused for every item; each pass fills every slot before the row is
                // added.
                object[] values = new object[properties.Count];
                foreach (T item in data)
                {
                    for (int i = 0; i < values.Length; i++)
                    {
                        values[i] = properties[i].GetValue(item);
                    }
                    table.Rows.Add(values);
                }
            }
            catch (Exception ex) 
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryViewerForm", "GenerateTransposedTable", ex);
            }
            return table;
        }

        /// <summary>
        /// Decodes the base64 text into a new MemoryStream positioned at its start; the caller owns
        /// the stream.
        /// </summary>
        private Stream GenerateStreamFromString(string s)
        {
            return new MemoryStream(Convert.FromBase64String(s));
        }

        /// <summary>
        /// Finds the logo, copies it into the config folder on first use, re-encodes it as PNG and
        /// inserts it on the first worksheet of excelFileName. Any failure, such as a missing
        /// source image or a locked workbook, is logged and the workbook is left as it was.
        /// </summary>
        public void exportwithLogo()
        {
            try
            {
                string installationDirectory = Application.StartupPath; // Will provide the task manager Bin folder path

                // Keeps the path up to the last "\TaskManager" part, so "C:\X\TaskManager\Bin"
                // gives "C:\X" and then "C:\X\Core\Images\pelvera_logo.png". If that text is
                // absent, LastIndexOf gives -1, Remove throws, and the catch logs it.
                installationDirectory = installationDirectory.Remove(installationDirectory.LastIndexOf("\\TaskManager"));
                installationDirectory = installationDirectory + "\\Core" + "\\Images" + "\\pelvera_logo.png";

                string instLocation = TaskManagerBase.ConfigFolderPath + "\\logo.png";
                // A logo.png already in the config folder is used as it is and not overwritten by
                // the installed image.
                if (!File.Exists(instLocation))
                {
                    File.Copy(installationDirectory, instLocation);
                }
                using (System.Drawing.Bitmap obj = new System.Drawing.Bitmap(instLocation))
                {

                    using (MemoryStream mm = new MemoryStream())
                    {
                        // Loading into a Bitmap and saving again means the bytes passed on are
                        // PNG, whatever image format the config copy holds.
                        obj.Save(mm, System.Drawing.Imaging.ImageFormat.Png);
                        byte[] byteImage = mm.ToArray();
                        string strBase64 = Convert.ToBase64String(byteImage);

                        Stream stream = GenerateStreamFromString(strBase64);

                        using (SpreadsheetDocument workbook = SpreadsheetDocument.Open(excelFileName, true))
                        {
                            WorkbookPart workbookPart = workbook.WorkbookPart;
                            WorksheetPart worksheetPart = workbookPart.WorksheetParts.First();
                            // Anchors the picture from column 0, row 0 to column 0, row 1, both
                            // zero-based; the fixed offsets in GenerateWorksheetDrawing set the
                            // exact corners.
                            InsertImage(worksheetPart, 0, 0, 1, 0, stream);
                            workbook.WorkbookPart.Workbook.Save();
                            workbook.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("XlsxExporter", "exportwithLogo", ex.Message);
            }
        }
        /// <summary>
        /// row and column fill the anchor's start marker, and fromRow and fromColumn fill its end
        /// marker. The "rId2" on the worksheet drawing element must equal the relationship id given
        /// to the drawings part, and the image part's "rId1" must equal the Embed id in the blip,
        /// or the picture does not resolve.
        /// </summary>
        static void InsertImage(WorksheetPart worksheetPart, int row, int column, int fromRow, int fromColumn, Stream stream)
        {
            DocumentFormat.OpenXml.Spreadsheet.Drawing drawing = new DocumentFormat.OpenXml.Spreadsheet.Drawing() { Id = "rId2" };

            // Append to worksheet
            worksheetPart.Worksheet.Append(drawing);

            // Create drawings part
            DrawingsPart drawingsPart = worksheetPart.AddNewPart<DrawingsPart>("rId2");

            // Builds the anchor XML that refers to the image part's "rId1"; the image part itself
            // is added next.
            GenerateWorksheetDrawing(drawingsPart, row, column, fromRow, fromColumn);

            // Create image part
            ImagePart imagePart = drawingsPart.AddNewPart<ImagePart>("image/jpeg", "rId1");

            // The stream is read from its current position, which is its start when it comes from
            // GenerateStreamFromString.
            imagePart.FeedData(stream);
        }

        /// <summary>
        /// Writes the drawing XML for one picture in a two-cell anchor. Marker offsets are in EMUs,
        /// 9525 per pixel at 96 DPI, so 38100 is 4 pixels into the start column. EditAs OneCell
        /// makes the picture move with its cells but not resize with them.
        /// </summary>
        private static void GenerateWorksheetDrawing(DrawingsPart drawingsPart, int row, int column, int fromRow, int fromColumn)
        {
            Spreadsheet.WorksheetDrawing worksheetDrawing1 = new Spreadsheet.WorksheetDrawing();
            worksheetDrawing1.AddNamespaceDeclaration("xdr", "http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing");
            worksheetDrawing1.AddNamespaceDeclaration("a", "http://schemas.openxmlformats.org/drawingml/2006/main");
            // The anchor's children are appended in the schema's order: from marker, to marker,
            // picture, then client data.
            Spreadsheet.TwoCellAnchor twoCellAnchor1 = new Spreadsheet.TwoCellAnchor() { EditAs = Spreadsheet.EditAsValues.OneCell };

            Spreadsheet.FromMarker fromMarker1 = new Spreadsheet.FromMarker();
            Spreadsheet.ColumnId columnId1 = new Spreadsheet.ColumnId();
            // Marker indexes are zero-based column and row numbers, written as text.
            columnId1.Text = column.ToString();
            Spreadsheet.ColumnOffset columnOffset1 = new Spreadsheet.ColumnOffset();
            columnOffset1.Text = "38100";
            Spreadsheet.RowId rowId1 = new Spreadsheet.RowId();
            rowId1.Text = row.ToString();
            Spreadsheet.RowOffset rowOffset1 = new Spreadsheet.RowOffset();
            rowOffset1.Text = "0";

            fromMarker1.Append(columnId1);
            fromMarker1.Append(columnOffset1);
            fromMarker1.Append(rowId1);
            fromMarker1.Append(rowOffset1);

            Spreadsheet.ToMarker toMarker1 = new Spreadsheet.ToMarker();
            Spreadsheet.ColumnId columnId2 = new Spreadsheet.ColumnId();
            columnId2.Text = fromColumn.ToString();
            Spreadsheet.ColumnOffset columnOffset2 = new Spreadsheet.ColumnOffset();
            columnOffset2.Text = "542925";
            Spreadsheet.RowId rowId2 = new Spreadsheet.RowId();
            rowId2.Text = (fromRow).ToString();
            Spreadsheet.RowOffset rowOffset2 = new Spreadsheet.RowOffset();
            rowOffset2.Text = "161925";

            toMarker1.Append(columnId2);
            toMarker1.Append(columnOffset2);
            toMarker1.Append(rowId2);
            toMarker1.Append(rowOffset2);

            Spreadsheet.Picture picture1 = new Spreadsheet.Picture();

            Spreadsheet.NonVisualPictureProperties nonVisualPictureProperties1 = new Spreadsheet.NonVisualPictureProperties();
            Spreadsheet.NonVisualDrawingProperties nonVisualDrawingProperties1 = new Spreadsheet.NonVisualDrawingProperties() { Id = 2U, Name = "Pelvera_logo" };
            Spreadsheet.NonVisualPictureDrawingProperties nonVisualPictureDrawingProperties1 = new Spreadsheet.NonVisualPictureDrawingProperties();
            // NoChangeAspect keeps the width-to-height ratio fixed when the picture is resized in
            // Excel.
            Drawing.PictureLocks pictureLocks1 = new Drawing.PictureLocks() { NoChangeAspect = true };

            nonVisualPictureDrawingProperties1.Append(pictureLocks1);

            nonVisualPictureProperties1.Append(nonVisualDrawingProperties1);
            nonVisualPictureProperties1.Append(nonVisualPictureDrawingProperties1);

            Spreadsheet.BlipFill blipFill1 = new Spreadsheet.BlipFill();

            // Embed must equal the relationship id InsertImage gives the image part, "rId1".
            Drawing.Blip blip1 = new Drawing.Blip() { Embed = "rId1", CompressionState = Drawing.BlipCompressionValues.Print };
            blip1.AddNamespaceDeclaration("r", "http://schemas.openxmlformats.org/officeDocument/2006/relationships");

            Drawing.BlipExtensionList blipExtensionList1 = new Drawing.BlipExtensionList();

            Drawing.BlipExtension blipExtension1 = new Drawing.BlipExtension() { Uri = "{28A0092B-C50C-407E-A947-70E740481C1C}" };

            // This a14 extension adds useLocalDpi set to false, carried in the blip's extension
            // list under its fixed URI.
            UseLocalDpi useLocalDpi1 = new UseLocalDpi() { Val = false };
            useLocalDpi1.AddNamespaceDeclaration("a14", "http://schemas.microsoft.com/office/drawing/2010/main");

            blipExtension1.Append(useLocalDpi1);

            blipExtensionList1.Append(blipExtension1);

            blip1.Append(blipExtensionList1);
            // Stretch with an empty fill rectangle scales the image to fill the whole picture
            // frame.
            Drawing.Stretch stretch1 = new Drawing.Stretch();
            Drawing.FillRectangle fillRectangle1 = new Drawing.FillRectangle();

            stretch1.Append(fillRectangle1);

            blipFill1.Append(blip1);
            blipFill1.Append(stretch1);

            Spreadsheet.ShapeProperties shapeProperties1 = new Spreadsheet.ShapeProperties();

            Drawing.Transform2D transform2D1 = new Drawing.Transform2D();
            // Offset and extents are also in EMUs, placing the shape frame beside what the two
            // markers give.
            Drawing.Offset offset1 = new Drawing.Offset() { X = 1257300L, Y = 762000L };
            Drawing.Extents extents1 = new Drawing.Extents() { Cx = 2943225L, Cy = 2257425L };

            transform2D1.Append(offset1);
            transform2D1.Append(extents1);

            Drawing.PresetGeometry presetGeometry1 = new Drawing.PresetGeometry() { Preset = Drawing.ShapeTypeValues.Rectangle };
            Drawing.AdjustValueList adjustValueList1 = new Drawing.AdjustValueList();

            presetGeometry1.Append(adjustValueList1);

            shapeProperties1.Append(transform2D1);
            shapeProperties1.Append(presetGeometry1);

            picture1.Append(nonVisualPictureProperties1);
            picture1.Append(blipFill1);
            picture1.Append(shapeProperties1);
            Spreadsheet.ClientData clientData1 = new Spreadsheet.ClientData();

            twoCellAnchor1.Append(fromMarker1);
            twoCellAnchor1.Append(toMarker1);
            twoCellAnchor1.Append(picture1);
            twoCellAnchor1.Append(clientData1);

            worksheetDrawing1.Append(twoCellAnchor1);

            // Assigning the root element writes this tree as the drawings part's content.
            drawingsPart.WorksheetDrawing = worksheetDrawing1;
        }

        /// <summary>
        /// Adds one link per entry of statisticsdictionary whose key does not contain "Statistics",
        /// in enumeration order, in column B from row 26 down. With keys "Farm Statistics",
        /// "Servers" and "Web Apps", B26 links to Servers!A1 and B27 to 'Web Apps'!A1. Cancellation
        /// is checked once before any change; a default token never cancels. Exceptions are logged
        /// by message.
        /// </summary>
        public void FarmHyperLinks( [Optional] CancellationToken cts)
        {
            using (SpreadsheetDocument workbook = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cts.IsCancellationRequested)
                    {
                        WorksheetPart worksheetPart = workbook.WorkbookPart.WorksheetParts.First();
                        Hyperlinks objWSHyperlinks;
                        int j = 26;
                        objWSHyperlinks = new Hyperlinks();
                        foreach (KeyValuePair<string, int?> kvp in statisticsdictionary)
                        {
                            // Skipped keys do not move j, so the links fill consecutive rows.
                            if (!kvp.Key.Contains("Statistics"))
                            {
                                Hyperlink objHyperlink = new Hyperlink();
                                objHyperlink.Reference = "B" + j;
                                // Sheet names with a space need single quotes in a cell reference
                                // such as 'Web Apps'!A1; plain names need none.
                                if (kvp.Key.Contains(' '))
                                    objHyperlink.Location = "'" + kvp.Key + "'" + "!A1";
                                else
                                    objHyperlink.Location = kvp.Key + "!A1";
                                objWSHyperlinks.Append(objHyperlink);
                                j++;
                            }
                        }
                        // The collected links reach the worksheet only through
                        // AppendHomeHyperlinks; the workbook is saved afterwards.
                        AppendHomeHyperlinks(worksheetPart.Worksheet, objWSHyperlinks);
                        workbook.WorkbookPart.Workbook.Save();
                        workbook.Close();
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("XlsxExporter", "FarmHyperLinks", ex.Message);
                }
            }
        }

        /// <summary>
        /// Adds a single link in B11 to the first cell of the "Feature Definitions" sheet, quoted
        /// because the name has a space. If the token is already cancelled, the file is opened and
        /// closed with no change. Any exception is discarded with no log entry.
        /// </summary>
        public void FeatureDefinitionsHyperLinks([Optional] CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument workbook = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetPart = workbook.WorkbookPart.WorksheetParts.First();
                        Hyperlinks objWSHyperlinks;
                        objWSHyperlinks = new Hyperlinks();
                        Hyperlink objHyperlink = new Hyperlink();
                        objHyperlink.Reference = "B" + "11";
                        objHyperlink.Location = "'Feature Definitions'" + "!A1";
                        objWSHyperlinks.Append(objHyperlink);
                        AppendHomeHyperlinks(worksheetPart.Worksheet, objWSHyperlinks);
                        workbook.WorkbookPart.Workbook.Save();
                        workbook.Close();
                    }
                }
                catch (Exception)
                {
                    
                }
            }
        }

        /// <summary>
        /// Same steps as FeatureDefinitionsHyperLinks with the link in B11 pointing to Servers!A1,
        /// unquoted because the name has no space. Exceptions are discarded without logging.
        /// </summary>
        public void ServersHyperLinks([Optional] CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument workbook = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetPart = workbook.WorkbookPart.WorksheetParts.First();
                        Hyperlinks objWSHyperlinks;
                        objWSHyperlinks = new Hyperlinks();
                        Hyperlink objHyperlink = new Hyperlink();
                        objHyperlink.Reference = "B" + "11";
                        objHyperlink.Location = "Servers" + "!A1";
                        objWSHyperlinks.Append(objHyperlink);
                        AppendHomeHyperlinks(worksheetPart.Worksheet, objWSHyperlinks);
                        workbook.WorkbookPart.Workbook.Save();
                        workbook.Close();
                    }
                }
                catch (Exception)
                {

                }
            }
        }
    }

}
