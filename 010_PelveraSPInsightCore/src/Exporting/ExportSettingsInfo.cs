/*
 * Holds the settings for one export run: the grid and export format, report name, date and
 * headers, evaluation limits, SQL query options and application details. It has no behaviour of
 * its own. In the code shown, only the ReportExport constructor fills it, setting ReportName,
 * ReportGenerateDate, ErrorLogFilePath, IsEval, CurrentDateTime and ReportHeadervalues.
 */
namespace Pelvera.SPInsight.Core.Exporting
{
    using System;
    using System.Collections.Generic;
    using System.Windows.Forms;

    public class ExportSettingsInfo
    {
        #region Constructor

        public ExportSettingsInfo()
        {

        }

        #endregion Constructor

        #region Properties

        public int EvalRecordInfo { get; set; }

        public int MaxEvalRecordCount { get; set; }

        public string ExportFormat { get; set; }

        public DataGridView Grd { get; set; }

        public string ReportGenerateDate { get; set; }

        public string DomainName { get; set; }

        public string ServerName { get; set; }

        public Form ParentForm { get; set; }

        public string XLSVersion { get; set; }

        /// <summary>
        /// Holds query texts as a list, whereas ReportExport takes a single string that it splits
        /// on '|' in dual-grid mode.
        /// </summary>
        public List<string> SQLQueryList { get; set; }

        public bool IsSQLExportSupported { get; set; }

        public string ReportName { get; set; }

        public string ApplicationDirectoryPath { get; set; }

        public string ApplicationName { get; set; }

        public string ApplicationVersion { get; set; }

        public DateTime CurrentDateTime { get; set; }

        public string ErrorLogFilePath { get; set; }

        public bool IsEval { get; set; }

        public Dictionary<string, string> ReportHeadervalues { get; set; }

        public bool IncludeSQLFormat { get; set; }

        public bool DualGridOption { get; set; }

        #endregion
       
    }
}
