using System;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using Xunit;

namespace SPInsight.Tests.Part010
{
    /// <summary>
    /// The desktop app's unfiltered report export (001 ReportResultDetails.LoadReportDetails in
    /// export mode, then ExportToExcel), through the 010 pieces it calls: 001's WPF types do not
    /// load under Mono. Needs the SQL Server stand-in on 127.0.0.1,14330.
    /// </summary>
    [Collection("Part010 data folder")]
    public class ReportExportTests
    {
        [Fact]
        public void AnUnfilteredReportExportWritesTheJobsRows()
        {
            string connectionString = "Data Source=127.0.0.1,14330;Initial Catalog=SPInsight010Report_" + Guid.NewGuid().ToString("N").Substring(0, 8) + ";User ID=sa;Password=StandIn#1";
            string file = Path.Combine(Path.GetTempPath(), "report010_" + Guid.NewGuid().ToString("N") + ".xlsx");
            using (SharePointContext context = new SharePointContext(connectionString))
            {
                context.ReportContentDatabases.Add(new ReportContentDatabases { jobId = 7, Database_Name = "WSS_Content_Intranet" });
                context.ReportContentDatabases.Add(new ReportContentDatabases { jobId = 7, Database_Name = "WSS_Content_MySites" });
                context.ReportContentDatabases.Add(new ReportContentDatabases { jobId = 8, Database_Name = "WSS_Content_Other" });
                context.SaveChanges();
            }
            try
            {
                using (SqlConnection connection = new SqlConnection(connectionString))
                {
                    connection.Open();
                    SqlCommand command = new SqlCommand("select * from [ReportContentDatabases] where jobId = @jobId", connection);
                    command.Parameters.AddRange(new[] { new SqlParameter("@jobId", 7) });
                    SqlDataReader reader = command.ExecuteReader();
                    new XlsxExporter { excelFileName = file }.CreateWorksheetWithSql("Content Databases", reader, null);
                    reader.Close();
                }

                using (SpreadsheetDocument document = SpreadsheetDocument.Open(file, false))
                {
                    Row[] rows = document.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<Row>().Skip(1).ToArray();
                    int name = Array.IndexOf(rows[0].Elements<Cell>().Select(c => c.CellValue.Text).ToArray(), "Database_Name");
                    Assert.Equal(new[] { "WSS_Content_Intranet", "WSS_Content_MySites" }, rows.Skip(1).Select(r => r.Elements<Cell>().ElementAt(name).CellValue.Text));
                }
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
