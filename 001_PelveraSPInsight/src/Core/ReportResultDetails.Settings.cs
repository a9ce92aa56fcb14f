namespace Pelvera.SPInsight.Core
{
    public partial class ReportResultDetails
    {
        /// <summary>
        /// The settings the result view reads when it loads a report: the user's row limit for a
        /// result and the columns that every report table's select starts with. Nested here so
        /// that it does not meet the Settings page where both namespaces are imported.
        /// </summary>
        public class Settings
        {
            public static Settings Current { get; } = new Settings();

            public UserSettingValues UserSettings { get; } = new UserSettingValues();

            public ReportFields MinReportFileds { get; } = new ReportFields();

            public class UserSettingValues
            {
                /// <summary>
                /// The most rows a result view loads: one page of the result, the 500 rows the
                /// result page shows (ViewResult.rowsPerPage, LoadGridData's page size).
                /// </summary>
                public int MaxRecordResultView { get; set; } = 500;
            }

            /// <summary>
            /// Per report table, the columns its select always takes: the row's Id and its job,
            /// which the view's own columns leave out. The caller appends the separator.
            /// </summary>
            public class ReportFields
            {
                public string ReportContentDatabases { get { return "[Id] , [jobId] "; } }
            }
        }
    }
}
