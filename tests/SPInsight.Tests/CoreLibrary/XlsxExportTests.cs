using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Exporting;
using Xunit;

namespace SPInsight.Tests.CoreLibrary
{
    public class XlsxExportTests
    {
        [Fact]
        public void ReportRowsAreWrittenToAWorksheetThatOpenXmlReadsBack()
        {
            DataTable rows = new DataTable();
            rows.Columns.Add("Title", typeof(string));
            rows.Columns.Add("Items", typeof(int));
            rows.Rows.Add("Documents", 12);
            rows.Rows.Add("Site Pages", 3);
            string file = Path.Combine(Path.GetTempPath(), "export010_" + Guid.NewGuid().ToString("N") + ".xlsx");
            try
            {
                XlsxFileExporter exporter = new XlsxFileExporter { excelFileName = file };
                exporter.OpenDocument("List Inventory", rows.CreateDataReader()).Wait();

                using (SpreadsheetDocument document = SpreadsheetDocument.Open(file, false))
                {
                    Assert.Equal("List Inventory", document.WorkbookPart.Workbook.Descendants<Sheet>().Single().Name.Value);
                    Row[] sheetRows = document.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<Row>().ToArray();
                    Assert.Equal(new[] { "List Inventory" }, sheetRows[0].Elements<Cell>().Select(c => c.CellValue.Text));
                    Assert.Equal(new[] { "Title", "Items" }, sheetRows[1].Elements<Cell>().Select(c => c.CellValue.Text));
                    Cell[] first = sheetRows[2].Elements<Cell>().ToArray();
                    Assert.Equal(new[] { "A5", "B5" }, first.Select(c => c.CellReference.Value));
                    Assert.Equal(new[] { "Documents", "12" }, first.Select(c => c.CellValue.Text));
                    Assert.True(first[1].DataType.Value == CellValues.Number, first[1].OuterXml);
                    Assert.Equal(new[] { "Site Pages", "3" }, sheetRows[3].Elements<Cell>().Select(c => c.CellValue.Text));
                }
            }
            finally
            {
                File.Delete(file);
            }
        }

        private class Library
        {
            public string Title { get; set; }
            public string SizeMB { get; set; }
        }

        [Fact]
        public void ADetailSheetFiltersEveryRowAndWritesNumbersInvariant()
        {
            string file = Path.Combine(Path.GetTempPath(), "detail010_" + Guid.NewGuid().ToString("N") + ".xlsx");
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            try
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
                XlsxExporter exporter = new XlsxExporter { excelFileName = file };
                exporter.CreateExcelDocument<Library>("Summary", null);
                exporter.UpdateExcelDifferentSheet("Libraries", Enumerable.Range(1, 20).Select(i => new Library { Title = "Library " + i, SizeMB = (i + 0.5).ToString() }), 2, CancellationToken.None, null);

                using (SpreadsheetDocument document = SpreadsheetDocument.Open(file, false))
                {
                    Sheet sheet = document.WorkbookPart.Workbook.Descendants<Sheet>().Single(s => s.Name == "Libraries");
                    Worksheet worksheet = ((WorksheetPart)document.WorkbookPart.GetPartById(sheet.Id)).Worksheet;
                    Assert.Equal("A4:B24", worksheet.GetFirstChild<AutoFilter>().Reference.Value);
                    Assert.Equal("1.5", worksheet.Descendants<Cell>().Single(c => c.CellReference == "B5").CellValue.Text);
                }
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
                File.Delete(file);
            }
        }

        [Fact]
        public void SummaryPageHeaderCellsCarryTheirRowNumber()
        {
            DataTable rows = new DataTable();
            rows.Columns.Add("Title", typeof(string));
            rows.Columns.Add("Items", typeof(int));
            rows.Rows.Add("Documents", 12);
            string file = Path.Combine(Path.GetTempPath(), "summary010_" + Guid.NewGuid().ToString("N") + ".xlsx");
            try
            {
                XlsxExporter exporter = new XlsxExporter { excelFileName = file };
                exporter.CreateSummaryPage("Summary", rows.CreateDataReader(), null, null, null).Wait();

                using (SpreadsheetDocument document = SpreadsheetDocument.Open(file, false))
                {
                    Row header = document.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<Row>().Single(r => r.RowIndex.Value == 5);
                    Assert.Equal(new[] { "A5", "B5" }, header.Elements<Cell>().Select(c => c.CellReference.Value));
                    Assert.Equal(new[] { "Title", "Items" }, header.Elements<Cell>().Select(c => c.CellValue.Text));
                }
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
