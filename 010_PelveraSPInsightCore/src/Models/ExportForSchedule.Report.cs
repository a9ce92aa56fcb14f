using System;
using System.Data.Entity;
using System.Data.SqlClient;
using System.Linq;
using System.Text.RegularExpressions;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// The schedule export's report, job and file (set by its constructor), the licence its callers
    /// hand it, and the export of the report's table for the job.
    /// </summary>
    public partial class ExportForSchedule
    {
        /// <summary>The report name.</summary>
        private string reportName;
        /// <summary>The job whose rows are exported.</summary>
        private int jobId;
        /// <summary>The .xlsx file written.</summary>
        private string exportFilePath;

        internal EvalTypeEnum cac
        {
            get { return vEvalTypeEnum; }
            set { vEvalTypeEnum = value; }
        }

        internal EvalTypeEnum publishAgentLicenseType
        {
            get { return vEvalTypeEnum; }
            set { vEvalTypeEnum = value; }
        }

        /// <summary>
        /// Writes the job's rows of the report's table (the report data model named "Report" and
        /// the report name without spaces, e.g. "Content Databases" gives ReportContentDatabases)
        /// to the export file, under the report's headers. The same export is made for a scheduled
        /// and a manual run.
        /// </summary>
        public void LoadReportDetails(bool isManualRun)
        {
            string modelName = "Report" + Regex.Replace(reportName ?? "", "[^A-Za-z0-9]", "");
            Type model = typeof(SharePointContext).GetProperties()
                .Where(p => p.PropertyType.IsGenericType && p.PropertyType.GetGenericTypeDefinition() == typeof(DbSet<>))
                .Select(p => p.PropertyType.GetGenericArguments()[0])
                .FirstOrDefault(t => string.Equals(t.Name, modelName, StringComparison.OrdinalIgnoreCase));
            if (model == null)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ExportForSchedule", "LoadReportDetails", "No report table for " + reportName, new ArgumentException(reportName));
                return;
            }
            // GetReportExportHeaders counts the records of this table.
            filePath = model.Name;
            try
            {
                string connectionString = new DBConnectionString().GetConnectionString();
                using (SqlConnection reportDBConnection = new SqlConnection(connectionString))
                {
                    reportDBConnection.Open();
                    SqlCommand command = new SqlCommand("select * from [" + model.Name + "] where jobId = @jobId", reportDBConnection);
                    command.Parameters.AddWithValue("@jobId", jobId);
                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        exporter = new XlsxExporter { excelFileName = exportFilePath, AgentLicenseType = vEvalTypeEnum };
                        exporter.CreateWorksheetWithSql(reportName, reader, GetReportExportHeaders());
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ExportForSchedule", "LoadReportDetails", reportName, ex);
            }
        }
    }
}
