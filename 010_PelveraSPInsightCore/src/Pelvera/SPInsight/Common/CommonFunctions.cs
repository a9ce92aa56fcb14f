using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.Charts;
using Pelvera.SPInsight.Core.ProcessManagement;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Common
{
    /// <summary>
    /// Requests to the agent and the IIS log work of the usage reports and the dashboard: the W3C
    /// logs found in the folders of the IIS settings are read into ReportIISLogEntries for a job,
    /// with their totals per page and user in ReportUsageHitsTables, and the dashboard's hourly
    /// hits are counted from them into LineChartData.
    /// </summary>
    public partial class CommonFunctions : IDisposable
    {
        private TaskRunnerCore runnerCore;

        public CommonFunctions()
        {
        }

        public CommonFunctions(TaskRunnerCore core)
        {
            runnerCore = core;
        }

        /// <summary>Sends a report request to the agent through the task runner.</summary>
        public void SendMessage(ReportProperties reportProperties, int jobId)
        {
            if (runnerCore == null)
            {
                runnerCore = new TaskRunnerCore();
            }
            runnerCore.SendMessage(reportProperties, jobId);
        }

        public bool IsProfileExists(string profileName)
        {
            return ProfileManagerBase.IsProfileExists(profileName);
        }

        public ICredentials GetNetworkCredential(string profileName)
        {
            return ProfileManagerBase.GetNetworkCredential(profileName);
        }

        /// <summary>
        /// Stores the IIS log entries of the report's period whose page lies under the report URL
        /// (anywhere, for User Visits on the web application),
        /// and their totals per page and user.
        /// The log folders are reached with the rights of this process.
        /// </summary>
        public void ProcessIISLog(ReportProperties reportProperties, int jobId, string userName, string password)
        {
            try
            {
                List<ReportIISLogEntries> entries = ReadIISLogEntries(reportProperties, jobId);
                using (SharePointContext context = new SharePointContext(new DBConnectionString().GetConnectionString()))
                {
                    context.ReportIISLogData.AddRange(entries);
                    // The usage reports read the hits per page and user: all of them, those of the
                    // most recent day, of the 31 days up to it, and the GET requests.
                    foreach (var hits in entries.GroupBy(e => new { e.uristem, e.username }))
                    {
                        DateTime recent = hits.Max(e => e.date);
                        context.ReportUsageTable.Add(new ReportUsageHitsTables { URL = hits.Key.uristem, UserName = hits.Key.username, TotalHits = hits.Count(), RecentDate = recent, RecentDayHits = hits.Count(e => e.date == recent), Last31DayHits = hits.Count(e => e.date > recent.AddDays(-31)), GetMethodCount = hits.Count(e => e.method == "GET"), jobId = jobId });
                    }
                    context.SaveChanges();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ProcessIISLog", ex.Message);
            }
        }

        /// <summary>The visited-date reports read the last visits from the stored IIS log entries.</summary>
        public void GetLastVisitedFromIISLog(ReportProperties reportProperties, int jobId, string userName, string password)
        {
            ProcessIISLog(reportProperties, jobId, userName, password);
        }

        /// <summary>Counts the job's page hits under the URL per hour of the day into LineChartData.</summary>
        public void CalculatePageHitsHourlyData(int jobId, string url)
        {
            try
            {
                using (SharePointContext context = new SharePointContext(new DBConnectionString().GetConnectionString()))
                {
                    string path = Uri.UnescapeDataString(GetPath(url));
                    var hours = context.ReportIISLogData.Where(e => e.jobId == jobId).ToList()
                        .Where(e => e.uristem != null && e.uristem.StartsWith(path, StringComparison.OrdinalIgnoreCase))
                        .GroupBy(e => (e.time ?? "00").Split(':')[0])
                        .OrderBy(g => g.Key);
                    foreach (var hour in hours)
                    {
                        context.LineChartDatas.Add(new LineChartData { hours = hour.Key, hits = hour.Count(), jobID = jobId });
                    }
                    context.SaveChanges();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CalculatePageHitsHourlyData", ex.Message);
            }
        }

        /// <summary>
        /// Reads the W3C extended log files (#Fields header) of every folder in the IIS settings
        /// and keeps the entries dated within the report period whose page lies under its URL
        /// (anywhere, for User Visits on the web application).
        /// </summary>
        internal static List<ReportIISLogEntries> ReadIISLogEntries(ReportProperties reportProperties, int jobId)
        {
            List<ReportIISLogEntries> entries = new List<ReportIISLogEntries>();
            IISSettings settings = IISSettings.CreateInstance(false);
            if (settings == null)
            {
                return entries;
            }
            DateTime from = reportProperties.StartDate.Date;
            DateTime until = reportProperties.EndDate.Date;
            if (reportProperties.DateRange == "Last N Days")
            {
                until = DateTime.Now.Date;
                from = until.AddDays(1 - Math.Max(1, reportProperties.Days));
            }
            // User Visits on the web application (scope 2) walks every site collection of it, so keeps every page.
            string path = reportProperties.Name == "User Visits" && reportProperties.Scope == 2 ? "" : GetPath(reportProperties.Url);
            foreach (IISSettings.IISSettingsClass folder in settings.IISLogList)
            {
                if (string.IsNullOrEmpty(folder.IISPath) || !Directory.Exists(folder.IISPath))
                {
                    continue;
                }
                foreach (string file in Directory.GetFiles(folder.IISPath, "*.log", SearchOption.AllDirectories))
                {
                    string[] fields = null;
                    foreach (string line in File.ReadLines(file))
                    {
                        if (line.StartsWith("#Fields:"))
                        {
                            fields = line.Substring(8).Trim().Split(' ');
                            continue;
                        }
                        if (line.StartsWith("#") || fields == null)
                        {
                            continue;
                        }
                        string[] values = line.Split(' ');
                        Func<string, string> value = name => { int i = Array.IndexOf(fields, name); return i >= 0 && i < values.Length ? values[i] : null; };
                        DateTime date;
                        if (!DateTime.TryParse(value("date"), CultureInfo.InvariantCulture, DateTimeStyles.None, out date) || date.Date < from || date.Date > until)
                        {
                            continue;
                        }
                        string uriStem = value("cs-uri-stem");
                        if (uriStem == null || !uriStem.StartsWith(path, StringComparison.OrdinalIgnoreCase))
                        {
                            continue;
                        }
                        string uriQuery = value("cs-uri-query");
                        entries.Add(new ReportIISLogEntries { date = date, time = value("time"), cip = value("c-ip"), uristem = Uri.UnescapeDataString(uriStem), uriQuery = uriQuery == null || uriQuery == "-" ? "" : uriQuery, username = value("cs-username"), method = value("cs-method"), jobId = jobId });
                    }
                }
            }
            return entries;
        }

        /// <summary>True when the product database holds a table of that name.</summary>
        public static bool DoesTableExistsInDatabase(string tableName)
        {
            using (System.Data.SqlClient.SqlConnection connection = new System.Data.SqlClient.SqlConnection(new DBConnectionString().GetConnectionString()))
            using (System.Data.SqlClient.SqlCommand command = new System.Data.SqlClient.SqlCommand("select count(*) from INFORMATION_SCHEMA.TABLES where TABLE_NAME = @tableName", connection))
            {
                command.Parameters.AddWithValue("@tableName", tableName);
                connection.Open();
                return Convert.ToInt32(command.ExecuteScalar()) > 0;
            }
        }

        private static string GetPath(string url)
        {
            Uri uri;
            return Uri.TryCreate(url, UriKind.Absolute, out uri) ? uri.AbsolutePath.TrimEnd('/') : (url ?? string.Empty);
        }

        public void Dispose()
        {
            runnerCore = null;
        }
    }
}
