using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Exporting;
using Xunit;

namespace SPInsight.Tests.CoreLibrary
{
    /// <summary>Needs the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1,14330, as .ci/run starts it.</summary>
    public class ReportSheetExportTests
    {
        [Fact]
        public void ReportQueryRowsAreWrittenUnderTheirSummaryAndHeaders()
        {
            string file = Path.Combine(Path.GetTempPath(), "report010_" + Guid.NewGuid().ToString("N") + ".xlsx");
            string connectionString = "Data Source=127.0.0.1,14330;Initial Catalog=master;User ID=sa;Password=StandIn#1";
            try
            {
                using (SqlConnection connection = new SqlConnection(connectionString))
                {
                    connection.Open();
                    new SqlCommand("CREATE TABLE ReportListInventory (Title nvarchar(100), Items int)", connection).ExecuteNonQuery();
                    foreach (var row in new[] { new { Title = "Documents", Items = 12 }, new { Title = "Site Pages", Items = 3 } })
                    {
                        SqlCommand insert = new SqlCommand("INSERT INTO ReportListInventory (Title, Items) VALUES (@title, @items)", connection);
                        insert.Parameters.AddWithValue("@title", row.Title);
                        insert.Parameters.AddWithValue("@items", row.Items);
                        insert.ExecuteNonQuery();
                    }
                    SqlDataReader reader = new SqlCommand("SELECT Title, Items FROM ReportListInventory", connection).ExecuteReader();
                    XlsxExporter exporter = new XlsxExporter { excelFileName = file };
                    exporter.CreateWorksheetWithSql("List Inventory", reader, new Dictionary<string, string> { { "Report Name:", "List Inventory" } });
                }

                using (SpreadsheetDocument document = SpreadsheetDocument.Open(file, false))
                {
                    Assert.Equal("List Inventory", document.WorkbookPart.Workbook.Descendants<Sheet>().Single().Name.Value);
                    Row[] rows = document.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<Row>().ToArray();
                    Assert.Equal(new[] { "Report Name:", "List Inventory" }, rows[1].Elements<Cell>().Select(c => c.CellValue.Text));
                    Cell[] headers = rows[2].Elements<Cell>().ToArray();
                    Assert.Equal(new[] { "A6", "B6" }, headers.Select(c => c.CellReference.Value));
                    Assert.Equal(new[] { "Title", "Items" }, headers.Select(c => c.CellValue.Text));
                    Assert.Equal(new[] { "Documents", "12" }, rows[3].Elements<Cell>().Select(c => c.CellValue.Text));
                    Assert.Equal(new[] { "Site Pages", "3" }, rows[4].Elements<Cell>().Select(c => c.CellValue.Text));
                }
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
