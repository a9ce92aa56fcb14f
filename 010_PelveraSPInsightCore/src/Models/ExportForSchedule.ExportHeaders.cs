using System;
using System.Data.SqlClient;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Collections.Generic;
using System.Linq;
using Pelvera.SPInsight.Core;

namespace Pelvera.SPInsight.Core.Models
{
    public partial class ExportForSchedule
    {
        private string filePath;
        private string sourceJobName;

        /// <summary>
        /// Builds the ordered label/value pairs shown above an exported report, from the task
        /// settings saved under the task name. If the settings cannot be loaded, the dictionary
        /// comes back empty. If any step throws, the pairs added so far are still returned.
        /// </summary>
        public Dictionary<string, string> GetReportExportHeaders()
        {
            Dictionary<string, string> Headers = new Dictionary<string, string>();
            TaskSettings settings = null;
            // An empty task type is passed because only the stored settings are read here; this
            // object is not saved back.
            settings = TaskSettings.CreateInstance(_taskName, "");
            try
            {
                if (settings != null)
                {
                    // Labels end with a colon because they are written as they stand next to their
                    // values in the export header.
                    Headers.Add("Server Name:" , settings.SourceAgent.AgentName);
                    // WebInstance reports are listed under the category the user sees, not the
                    // stored one: "User Visits" goes under Audit & Compliance, and every other
                    // WebInstance report goes under Usage.
                    if (settings.ReportInfo.reportCategory == "WebInstance" && settings.ReportInfo.reportName != "User Visits")
                    {
                        Headers.Add("Report Category:", "Usage");
                    }
                    else if (settings.ReportInfo.reportCategory == "WebInstance" && settings.ReportInfo.reportName == "User Visits")
                    {
                        Headers.Add("Report Category:", "Audit & Compliance");
                    }
                    else
                    {
                        Headers.Add("Report Category:", settings.ReportInfo.reportCategory);
                    }
                    Headers.Add("Report Name:", settings.ReportInfo.reportName);
                    // These report names carry an AD scope in addition to the text scope. The list
                    // of names here must match the spellings used in reportName.
                    if(reportName == "Deleted Users in AD" || reportName == "Disabled Users in AD" || reportName == "User Visits" || reportName == "Effective Permissions of Users" || reportName == "Inaccessible Objects")
                    {
                        string scope = "";
                        // Only the first matching scope kind is taken, in the order site, list,
                        // list item, so one label is produced even if reportADScope names several
                        // kinds.
                        if (settings.ReportInfo.reportADScope.Contains("ADSiteSearchScope"))
                        {
                            scope = "All Site Objects,";
                        }
                        else if (settings.ReportInfo.reportADScope.Contains("ADListSearchScope"))
                        {
                            scope += "All List Objects,";
                        }
                        else if (settings.ReportInfo.reportADScope.Contains("ADListItemSearchScope"))
                        {
                            scope += "All List Item Objects,";
                        }
                        // Removes the trailing separator so that "All Site Objects," becomes "All
                        // Site Objects".
                        scope = scope.TrimEnd(',');
                        Headers.Add("Scope:", scope);
                        Headers.Add("Scope:", settings.ReportInfo.reportScopeInText);
                    }
                    else
                    {
                        Headers.Add("Scope:", settings.ReportInfo.reportScopeInText);
                    }
                    Headers.Add("URL:", settings.ReportInfo.reportURL);
                    // Counting records is optional for the header. On any database failure the
                    // "Number of Records:" entry is simply left out and the other headers remain.
                    try
                    {
                        DBConnectionString connectionStrings = new DBConnectionString();
                        string connectionString = connectionStrings.GetConnectionString();
                        SqlConnection reportDBConnection = new SqlConnection(connectionString);
                        reportDBConnection.Open();
                        // The table name is joined into the SQL text because a table name cannot
                        // be sent as a parameter. Only the job id is bound as a parameter.
                        SqlCommand count = new SqlCommand("select count(*) from " + filePath + " where jobId = @jobId", reportDBConnection);
                        count.Parameters.AddWithValue("@jobId", jobId);
                        // count(*) returns a SQL int, so the unboxing cast to int matches the type
                        // ExecuteScalar returns.
                        int tot = (int)count.ExecuteScalar();
                        reportDBConnection.Close();
                        Headers.Add("Number of Records:", tot.ToString());
                    }
                    catch (Exception ex)
                    {

                    }
                    // Reports without a date range get no "Date range:" entry at all, rather than
                    // an empty one.
                    if (settings.ReportInfo.reportHasDateRange)
                    {
                        if (settings.ReportInfo.ReportdateRange == "Last N Days")
                        {
                            // For example, reportDays 30 gives "Last 30 Days".
                            Headers.Add("Date range:", "Last " + settings.ReportInfo.reportDays + " Days");
                        }
                        else if (settings.ReportInfo.ReportdateRange == "Custom Date")
                        {
                            Headers.Add("Date range:", "From " + settings.ReportInfo.reportStartDate + " To " + settings.ReportInfo.reportEndDate);
                        }
                        else
                        {
                            Headers.Add("Date range:", settings.ReportInfo.ReportdateRange);
                        }
                    }
                    // Only the account-based reports list the user accounts they were run for.
                    if (reportName == "User Visits" || reportName == "Effective Permissions of Users" || reportName == "Inaccessible Objects")
                    {
                        Headers.Add("Accounts:", settings.ReportInfo.reportADUserNames);
                    }
                }
                return Headers;
            }
            catch (Exception Ex)
            {
            }
            return Headers;
        }
        /// <summary>
        /// Runs Query against the report database and writes its rows to a worksheet in the file
        /// exportFilePath, with the summary headers placed above the rows. Any failure is swallowed, and no
        /// file is guaranteed to be written.
        /// </summary>
        private void ExportQueryToExcel(string Query)
        {
            try
            {
                DBConnectionString connectionStrings = new DBConnectionString();
                string connectionString = connectionStrings.GetConnectionString();
                SqlDataReader reader = null;
                SqlCommand disablecommand = new SqlCommand();
                SqlConnection reportDBConnection = new SqlConnection();
                reportDBConnection = new SqlConnection(connectionString);
                reportDBConnection.Open();
                disablecommand = new SqlCommand();
                disablecommand.Connection = reportDBConnection;
                disablecommand.CommandText = Query;
                reader = disablecommand.ExecuteReader();
                XlsxExporter exporter = new XlsxExporter();
                exporter.excelFileName = exportFilePath;
                // The headers are built while the reader is still open, so GetReportExportHeaders
                // opens its own connection rather than reusing this one.
                exporter.CreateWorksheetWithSql(reportName, reader, GetReportExportHeaders());
                reader.Close();
                reportDBConnection.Close();
            }
            catch (Exception Ex)
            {
            }
        }
        private string GetAllUsers()
        {
            string AllUsers = "";
            return AllUsers;
        }
    }
}
