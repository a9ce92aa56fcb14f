namespace Pelvera.SPInsight.Core.Exporting
{
    using System;
    using System.Data;
    using System.Data.SqlClient;
    using System.Drawing;
    using System.IO;
    using System.Linq;
    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;
    using Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet;
    using A = DocumentFormat.OpenXml.Drawing;

    /// <summary>
    /// The cell, sheet, colour and logo helpers that the other pieces of the exporter call: the
    /// cell writers are the ones declared in XlsxFileExporter.cs under the names the pieces use,
    /// the column letters come from GetColumnName.
    /// </summary>
    public partial class XlsxFileExporter
    {
        private static void WriteCell(string column, string itemValue, ref OpenXmlWriter writer, int styleIndex)
        {
            CreateCell(column, itemValue, ref writer, styleIndex);
        }

        /// <summary>The pieces call this for the values that parse as numbers.</summary>
        private static void InsertCellInWorksheet(string column, string itemValue, ref OpenXmlWriter writer, int styleIndex)
        {
            CreateCellNumber(column, itemValue, ref writer, styleIndex);
        }

        private static void WriteNumericCell(string column, string itemValue, ref OpenXmlWriter writer, int styleIndex)
        {
            CreateCellNumber(column, itemValue, ref writer, styleIndex);
        }

        private static void WriteDateTimeCell(string column, string itemValue, ref OpenXmlWriter writer, int styleIndex)
        {
            CreateCellDate(column, itemValue, ref writer, styleIndex);
        }

        private static void WriteBoolCell(string column, string itemValue, ref OpenXmlWriter writer, int styleIndex)
        {
            CreateCellBool(column, itemValue, ref writer, styleIndex);
        }

        private string GetColumnLetter(int index)
        {
            return GetColumnName(index);
        }

        private string GetExcelColumnName(int index)
        {
            return GetColumnName(index);
        }

        private string FilterOutGivenData(int index)
        {
            return GetColumnName(index);
        }

        /// <summary>Adds an empty worksheet of that name to the workbook and returns its part.</summary>
        private static WorksheetPart GetSheetName(WorkbookPart workbookPart, string sheetName)
        {
            WorksheetPart worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
            worksheetPart.Worksheet = new Worksheet(new SheetData());
            Sheets sheets = workbookPart.Workbook.GetFirstChild<Sheets>() ?? workbookPart.Workbook.AppendChild(new Sheets());
            uint sheetId = sheets.Elements<Sheet>().Select(s => s.SheetId.Value).DefaultIfEmpty(0u).Max() + 1;
            sheets.Append(new Sheet { Id = workbookPart.GetIdOfPart(worksheetPart), SheetId = sheetId, Name = sheetName });
            return worksheetPart;
        }

        /// <summary>The part of the worksheet of that name, or null.</summary>
        private WorksheetPart GetWorksheetPartByName(SpreadsheetDocument document, string sheetName)
        {
            Sheet sheet = document.WorkbookPart.Workbook.Descendants<Sheet>().FirstOrDefault(s => s.Name == sheetName);
            return sheet == null ? null : (WorksheetPart)document.WorkbookPart.GetPartById(sheet.Id);
        }

        /// <summary>
        /// Gives the cell at (zero-based column, one-based row) a solid fill of the colour (hex
        /// RGB, with or without '#'), adding the fill and its cell format to the stylesheet.
        /// </summary>
        private void FillCellColor(Worksheet worksheet, uint columnIndex, uint rowIndex, string color)
        {
            if (string.IsNullOrEmpty(color))
            {
                return;
            }
            WorkbookPart workbookPart = ((SpreadsheetDocument)worksheet.WorksheetPart.OpenXmlPackage).WorkbookPart;
            WorkbookStylesPart stylesPart = workbookPart.WorkbookStylesPart ?? workbookPart.AddNewPart<WorkbookStylesPart>();
            if (stylesPart.Stylesheet == null)
            {
                stylesPart.Stylesheet = CreateStylesheet();
            }
            Stylesheet stylesheet = stylesPart.Stylesheet;
            if (stylesheet.Fills == null)
            {
                stylesheet.Fills = new Fills(new Fill(new PatternFill { PatternType = PatternValues.None }), new Fill(new PatternFill { PatternType = PatternValues.Gray125 }));
            }
            if (stylesheet.CellFormats == null)
            {
                stylesheet.CellFormats = new CellFormats(new CellFormat());
            }
            string rgb = "FF" + color.TrimStart('#').ToUpperInvariant();
            stylesheet.Fills.Append(new Fill(new PatternFill(new ForegroundColor { Rgb = HexBinaryValue.FromString(rgb) }) { PatternType = PatternValues.Solid }));
            stylesheet.Fills.Count = (uint)stylesheet.Fills.ChildElements.Count;
            stylesheet.CellFormats.Append(new CellFormat { FillId = stylesheet.Fills.Count - 1, ApplyFill = true });
            stylesheet.CellFormats.Count = (uint)stylesheet.CellFormats.ChildElements.Count;

            SheetData sheetData = worksheet.GetFirstChild<SheetData>() ?? worksheet.AppendChild(new SheetData());
            Row row = sheetData.Elements<Row>().FirstOrDefault(r => r.RowIndex != null && r.RowIndex.Value == rowIndex);
            if (row == null)
            {
                row = new Row { RowIndex = rowIndex };
                sheetData.Append(row);
            }
            string reference = GetColumnName((int)columnIndex) + rowIndex;
            Cell cell = row.Elements<Cell>().FirstOrDefault(c => c.CellReference == reference);
            if (cell == null)
            {
                cell = new Cell { CellReference = reference };
                row.Append(cell);
            }
            cell.StyleIndex = stylesheet.CellFormats.Count - 1;
        }

        private Image ConvertToImage(byte[] data)
        {
            using (MemoryStream stream = new MemoryStream(data))
            {
                return new Bitmap(Image.FromStream(stream));
            }
        }

        private void SaveImage(SpreadsheetDocument document, WorksheetPart worksheetPart, string imageName, Stream stream)
        {
            SaveImage(document.WorkbookPart, worksheetPart, imageName, stream);
        }

        /// <summary>Places the image (the report logo) at the top left corner of the worksheet.</summary>
        private void SaveImage(WorkbookPart workbookPart, WorksheetPart worksheetPart, string imageName, Stream stream)
        {
            InsertImage(worksheetPart, 0, 0, 1, 0, stream);
        }

        /// <summary>
        /// Anchors the image from (column, row) to (toColumn, toRow), zero-based, in the sheet's
        /// drawing part.
        /// </summary>
        private static void InsertImage(WorksheetPart worksheetPart, int row, int column, int toRow, int toColumn, Stream stream)
        {
            DrawingsPart drawingsPart = worksheetPart.DrawingsPart ?? worksheetPart.AddNewPart<DrawingsPart>();
            if (drawingsPart.WorksheetDrawing == null)
            {
                drawingsPart.WorksheetDrawing = new Xdr.WorksheetDrawing();
                worksheetPart.Worksheet.Append(new Drawing { Id = worksheetPart.GetIdOfPart(drawingsPart) });
            }
            ImagePart imagePart = drawingsPart.AddImagePart(ImagePartType.Png);
            imagePart.FeedData(stream);
            uint pictureId = (uint)drawingsPart.WorksheetDrawing.ChildElements.Count + 1;

            Xdr.TwoCellAnchor anchor = new Xdr.TwoCellAnchor(
                new Xdr.FromMarker(new Xdr.ColumnId(column.ToString()), new Xdr.ColumnOffset("0"), new Xdr.RowId(row.ToString()), new Xdr.RowOffset("0")),
                new Xdr.ToMarker(new Xdr.ColumnId((toColumn + 1).ToString()), new Xdr.ColumnOffset("0"), new Xdr.RowId((toRow + 1).ToString()), new Xdr.RowOffset("0")),
                new Xdr.Picture(
                    new Xdr.NonVisualPictureProperties(
                        new Xdr.NonVisualDrawingProperties { Id = pictureId, Name = "Logo " + pictureId },
                        new Xdr.NonVisualPictureDrawingProperties(new A.PictureLocks { NoChangeAspect = true })),
                    new Xdr.BlipFill(new A.Blip { Embed = drawingsPart.GetIdOfPart(imagePart) }, new A.Stretch(new A.FillRectangle())),
                    new Xdr.ShapeProperties(new A.Transform2D(new A.Offset { X = 0, Y = 0 }, new A.Extents { Cx = 1800000, Cy = 600000 }), new A.PresetGeometry { Preset = A.ShapeTypeValues.Rectangle })),
                new Xdr.ClientData());
            drawingsPart.WorksheetDrawing.Append(anchor);
        }

        /// <summary>Runs the query on the product database and returns its rows.</summary>
        public DataTable SelectDataTable(string query, string connectionString)
        {
            DataTable table = new DataTable();
            using (SqlDataAdapter adapter = new SqlDataAdapter(query, connectionString))
            {
                adapter.Fill(table);
            }
            return table;
        }

        /// <summary>
        /// Turns each column into a row: the column name under "Property", then the row values
        /// ("Value" for a single row, as the List overload gives).
        /// </summary>
        public DataTable GenerateTransposedTable(DataTable table)
        {
            DataTable result = new DataTable();
            result.Columns.Add("Property");
            for (int j = 0; j < table.Rows.Count; j++)
            {
                result.Columns.Add(j == 0 ? "Value" : string.Format("Value({0})", j + 1));
            }
            foreach (DataColumn column in table.Columns)
            {
                DataRow row = result.NewRow();
                row[0] = column.ColumnName;
                for (int j = 0; j < table.Rows.Count; j++)
                {
                    row[j + 1] = Convert.ToString(table.Rows[j][column]);
                }
                result.Rows.Add(row);
            }
            return result;
        }

        public void Dispose()
        {
        }
    }
}
