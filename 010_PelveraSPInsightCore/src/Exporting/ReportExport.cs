/*
 * Exports report data into a spreadsheet through one shared ExcelExport instance. The constructor
 * records the report name, date and evaluation flag and copies them into an ExportSettingsInfo. It
 * also builds ReportHeaders, with "Report Name" first and then the caller's extra headers.
 * ExportReportsInteractivewithSQL starts the output with StartReportProcessing, runs one query or
 * several '|'-separated queries on a single SQL connection, and appends each result set.
 * EndCustomExportprocess then finishes the output with EndReportProcessing. Each method catches
 * exceptions inside its try block and logs only the message.
 */
namespace Pelvera.SPInsight.Core.Exporting
{
    using System;
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using System.Windows.Forms;
    using System.Runtime.InteropServices;

    using DocumentFormat.OpenXml.Spreadsheet;

    using Pelvera.SPInsight;
    using Pelvera.SPInsight.Core;
    using Pelvera.Windows.Application.Logging;

    using GridView = System.Windows.Forms.DataGridView;

    /// <summary>
    /// This class handles all the exporting options 
    /// </summary>
    public class ReportExport
    {
        #region Private Variables

        /// <summary>
        /// Filled once in the constructor; no code shown here copies later property changes into
        /// it.
        /// </summary>
        private ExportSettingsInfo exportSettings;
        public const string XLS_EXPORTX = "XLSX";
        public const string XLS_EXPORT = "XLS";
        /// <summary>
        /// Shared by the constructor, which hands it the header dictionary, and by both export
        /// methods, so the start and end of one output go through the same instance.
        /// </summary>
        private ExcelExport excel = new ExcelExport();

        #endregion Private Variables

        #region Constructors

        /// <summary>
        /// This is constructor and handles all exporting options.
        /// </summary>
        /// <param name="isEvalVersion">Indicates that whether report is eval version</param>
        /// <param name="strReportName">Report name which was shown in report </param>
        /// <param name="strReportGeneratedDate">Report generated date which was shown in the report</param>
        /// <param name="objCustomformat">Custom Format Reference</param>
        /// <param name="ReportHeadervals">Additional Report Headers</param>
        public ReportExport(bool isEvalVersion, string strReportName, string strReportGeneratedDate,
                        ref object objCustomformat, [Optional] Dictionary<string, string> ReportHeadervals)
        {
            try
            {
                // CurrentDateTime captures the moment the exporter is constructed, not the moment
                // data is written.
                ReportName = strReportName;
                ReportGenerateDate = strReportGeneratedDate;
                IsEval = isEvalVersion;
                CurrentDateTime = DateTime.Now;

                exportSettings = new ExportSettingsInfo();
                exportSettings.ReportName = ReportName;
                exportSettings.ReportGenerateDate = ReportGenerateDate;
                exportSettings.ErrorLogFilePath = ErrorLogFilePath;
                exportSettings.IsEval = IsEval;
                exportSettings.CurrentDateTime = CurrentDateTime;
                exportSettings.ReportHeadervalues = ReportHeaders;

                Cursor.Current = Cursors.WaitCursor;
               
                // The ExcelExport receives the caller's dictionary exactly as passed, which may be
                // null; the merged ReportHeaders built below is a separate dictionary.
                excel.ReportHeaders = ReportHeadervals;
                // A new dictionary is created here, so "Report Name" is always its first entry.
                ReportHeaders = new Dictionary<string, string>();
                ReportHeaders.Clear();
                ReportHeaders.Add("Report Name", strReportName);

                // For a null dictionary CheckDictinary returns false, and && stops before Count is
                // read; an empty dictionary skips the loop.
                if (CheckDictinary(ReportHeadervals) == true && ReportHeadervals.Count != 0)
                {
                    string strValue = string.Empty;
                    foreach (string display in ReportHeadervals.Keys)
                    {
                        // Keys already present are skipped, so the caller cannot override the
                        // report name; e.g. {"Site":"x","Report Name":"y"} gives {"Report Name":
                        // strReportName, "Site":"x"}.
                        if (!ReportHeaders.ContainsKey(display))
                        {
                            ReportHeadervals.TryGetValue(display, out strValue);
                            ReportHeaders.Add(display, strValue);
                        }

                    }
                }

            }
            catch (Exception ex)
            {

                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportExport", "ReportExport", ex.Message);
            }

        }

        /// <summary>
        /// Checks whether the given header values can be used in the report
        /// </summary>
        /// <param name="values">Header values</param>
        /// <returns>True when the values can be read</returns>
        private bool CheckDictinary(Dictionary<string, string> values)
        {
            // Returns true for any non-null dictionary, because Count is never negative; a null
            // argument throws on Count, is logged, and falls through to false.
            try
            {

                if (values.Count >= 0)
                {
                    return true;
                }
                else
                {
                    return true;
                }
            }

            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportExport", "CheckDictinary", ex.Message);
            }
            return false;
        }

        #endregion Constructors

        #region Public Properties

        /// <summary>
        /// Gets or sets Evaluation Record count.
        /// </summary>
        public int EvalRecordInfo
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets Report name.
        /// </summary>
        public string ReportName { get; set; }

        public string ApplicationShortName { get; set; }

        /// <summary>
        /// Gets or sets ErrorLog File path .
        /// </summary>
        public string ErrorLogFilePath { get; set; }

        /// <summary>
        /// Gets or sets whether is in Evaluation version.
        /// </summary>
        public bool IsEval { get; set; }

        /// <summary>
        /// Gets or sets Export format.
        /// </summary>
        public string ExportFormat { get; set; }

        /// <summary>
        /// Gets or sets Reportgrid.
        /// </summary>
        public GridView Grd { get; set; }

        /// <summary>
        /// Gets or sets Report generated date.
        /// </summary>
        public string ReportGenerateDate { get; set; }

        public string XLSVersion { get; set; }

        public DateTime CurrentDateTime { get; set; }


        public Dictionary<string, string> ReportHeaders { get; set; }

        public bool IsSQLFormatSelected { get; set; }
        public bool DualGridOption { get; set; }

        #endregion Public Properties

        #region Public Methods


        /// <summary>
        /// Used to export the results of SQL queries into the report.
        /// </summary>
        /// <param name="path">Define the file path.</param>        
        public void ExportReportsInteractivewithSQL(object CustomformatObject, string SQLQuery,String connectionString, string path, String errorMessage = "")
        {

            // Both are declared outside the try so the finally block can reach them; the
            // connection starts as an empty SqlConnection, so Dispose has an object even when
            // opening fails.
            SqlDataReader reader = null;
            SqlConnection connection = new SqlConnection();
            try
            {
                // Starts the output at path before any query runs; the matching
                // EndReportProcessing call is made by EndCustomExportprocess.
                excel.StartReportProcessing(path);
                // Keeps the full text, including any '|' separators, before it is split.
                this.strSqlQuery = SQLQuery;
                SqlCommand command = new SqlCommand();
                // Collects the column names of the current result set, which are passed to
                // AppendDatareaderforSQL as the header list.
                dynamic dy = new List<string>();
                connection = new SqlConnection(connectionString);
                connection.Open();

                if (DualGridOption)
                {
                    // Each segment runs as its own command. A trailing '|' gives an empty segment,
                    // whose ExecuteReader throws; the exception is logged and the remaining
                    // segments are skipped.
                    String[] cmds = SQLQuery.Split(new char[] { '|' });
                    foreach (string query in cmds)
                    {
                        SQLQuery = query;
                        command = new SqlCommand();
                        command.Connection = connection;
                        command.CommandText = SQLQuery;
                        // Every query reuses the same open connection, so the previous reader must
                        // be closed at the end of the loop body before the next ExecuteReader; a
                        // connection allows only one open reader unless MARS is enabled.
                        reader = command.ExecuteReader();

                        if (reader != null)
                        {
                            // A statement that returns no result set has FieldCount 0, leaves dy
                            // empty, and so appends nothing.
                            for (int i = 0; i <= reader.FieldCount - 1; i++)
                            {
                                dy.Add(reader.GetName(i));
                            }
                            if (dy.Count > 0)
                            {
                                excel.AppendDatareaderforSQL(reader, dy, errorMessage);
                            }
                        }
                        command = null;
                        reader.Close();
                        // Empties the name list so each query gets its own header; e.g. "SELECT
                        // a,b FROM t|SELECT c FROM u" yields [a,b] and then [c].
                        dy.Clear();
                    }
                }
                else
                {
                    // Without the dual-grid option, the whole text is sent as a single command,
                    // '|' included.
                    command = new SqlCommand();
                    command.Connection = connection;
                    command.CommandText = SQLQuery;
                    reader = command.ExecuteReader();

                    if (reader != null)
                    {
                        for (int i = 0; i <= reader.FieldCount - 1; i++)
                        {
                            dy.Add(reader.GetName(i));
                        }
                        if (dy.Count > 0)
                        {
                            excel.AppendDatareaderforSQL(reader, dy, errorMessage);
                        }
                    }
                    command = null;
                    reader.Close();
                }
                // Reached only when every query succeeds. After an exception the connection is
                // closed in the finally block.
                connection.Close();
                Cursor.Current = Cursors.WaitCursor;
            }
            
            catch (Exception ex)
            {
                // Only the message is logged, and the output started by StartReportProcessing is
                // not ended in this method.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportExport", "ExportReportsInteractivewithSQL", ex.Message);
            }
            finally
            {
                // Covers a reader that was left open when an exception interrupted the queries.
                if (reader != null)
                {
                    reader.Close();
                }
                // Dispose also closes the connection if it is still open.
                connection.Dispose();
            }

        }

        public enum AuthenticationMode
        {
            WindowsAuthentication,
            SQLAuthentication
        }

        #endregion Public Methods
        #region File Related

        /// <param name="objCustomformat"></param>
        /// <param name="isMessageBoxNeeded"></param>
        public void EndCustomExportprocess(object objCustomformat, Boolean isMessageBoxNeeded)
        {
            // Finishes the output started in ExportReportsInteractivewithSQL through the shared
            // ExcelExport; any exception is logged by its message only.
            try
            {
                excel.EndReportProcessing();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportExport", "EndCustomExportprocess", ex.Message);
            }

        }
        #endregion File Related
        #region DB Summary Report Propertie's

        public String strSQLDBname { get; set; }

        public String strSQLServerName { get; set; }

        public String strSQLServerUserPassword { get; set; }

        public String strSQLServerUserName { get; set; }

        /// <summary>
        /// Set by ExportReportsInteractivewithSQL to the full query text it was given.
        /// </summary>
        public String strSqlQuery { get; set; }

        public AuthenticationMode CurrentAuthMode { get; set; }

        #endregion DB Summary Report Propertie's
    }
}
