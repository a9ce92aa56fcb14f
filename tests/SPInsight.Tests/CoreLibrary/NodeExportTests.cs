using System;
using System.IO;
using System.Linq;
using System.Threading;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models.DataModels;
using Xunit;

namespace SPInsight.Tests.CoreLibrary
{
    /// <summary>Needs the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1,14330, as .ci/run starts it.</summary>
    [Collection("Core library data folder")]
    public class NodeExportTests
    {
        [Fact]
        public void ATreeNodeExportWritesTheRowsOfTheSelectedNode()
        {
            string connectionString = "Data Source=127.0.0.1,14330;Initial Catalog=SPInsight010Node_" + Guid.NewGuid().ToString("N").Substring(0, 8) + ";User ID=sa;Password=StandIn#1";
            string file = Path.Combine(Path.GetTempPath(), "node010_" + Guid.NewGuid().ToString("N") + ".xlsx");
            int jobId, tasksId;
            using (SharePointContext context = new SharePointContext(connectionString))
            {
                Job job = new Job { JobName = "Inventory", JobType = "T101", JobStatus = "Completed", TaskName = "Inventory", JobStarted = DateTime.Now };
                context.Jobs.Add(job);
                context.SaveChanges();
                jobId = job.uniqueId;
                context.Lists.Add(new List { JobId = jobId, Title = "Documents", BaseType = "DocumentLibrary" });
                List tasks = new List { JobId = jobId, Title = "Tasks", BaseType = "GenericList" };
                context.Lists.Add(tasks);
                context.SaveChanges();
                tasksId = tasks.uniqueId;
            }
            try
            {
                using (XlsxExporter exporter = new XlsxExporter(null, connectionString, file, jobId, SPTreeNodeType.List, ExportType.TreeNode, tasksId, 0, false, Product.EvalType))
                {
                    exporter.ExportExcel().Wait();
                }

                using (SpreadsheetDocument document = SpreadsheetDocument.Open(file, false))
                {
                    Row[] rows = document.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<Row>().ToArray();
                    string[] headers = rows[0].Elements<Cell>().Select(c => c.CellValue.Text).ToArray();
                    Assert.Equal(2, rows.Length);
                    Assert.Equal("Tasks", rows[1].Elements<Cell>().ElementAt(Array.IndexOf(headers, "Title")).CellValue.Text);
                    Assert.Equal(jobId.ToString(), rows[1].Elements<Cell>().ElementAt(Array.IndexOf(headers, "JobId")).CellValue.Text);
                }
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void AServiceExportWithoutAProgressIndicatorWritesTheServicesSheet()
        {
            string connectionString = "Data Source=127.0.0.1,14330;Initial Catalog=SPInsight010Service_" + Guid.NewGuid().ToString("N").Substring(0, 8) + ";User ID=sa;Password=StandIn#1";
            string file = Path.Combine(Path.GetTempPath(), "service010_" + Guid.NewGuid().ToString("N") + ".xlsx");
            int jobId;
            using (SharePointContext context = new SharePointContext(connectionString))
            {
                Job job = new Job { JobName = "Inventory", JobType = "T101", JobStatus = "Completed", TaskName = "Inventory", JobStarted = DateTime.Now };
                context.Jobs.Add(job);
                context.SaveChanges();
                jobId = job.uniqueId;
                Farm farm = new Farm { JobId = jobId, Name = "Farm", Id = Guid.NewGuid() };
                context.Farms.Add(farm);
                context.Services.Add(new Service { Farm = farm, Name = "SearchService", Id = Guid.NewGuid() });
                context.SaveChanges();
            }
            try
            {
                using (XlsxExporter exporter = new XlsxExporter(null, connectionString, file, jobId, SPTreeNodeType.Service, ExportType.TreeNode, null, 0, true, Product.EvalType))
                {
                    exporter.sptreeNodedictionary.Add(SPTreeNodeType.Service, "Services");
                    exporter.ServiceExport(exporter.statisticsdictionary, exporter.summarydictionary, CancellationToken.None).Wait();
                }

                using (SpreadsheetDocument document = SpreadsheetDocument.Open(file, false))
                {
                    Sheet services = document.WorkbookPart.Workbook.Descendants<Sheet>().Single(s => s.Name == "Services");
                    Worksheet worksheet = ((WorksheetPart)document.WorkbookPart.GetPartById(services.Id)).Worksheet;
                    Assert.Contains("SearchService", worksheet.Descendants<Cell>().Select(c => c.CellValue == null ? null : c.CellValue.Text));
                }
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
