namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// Type of report
    /// </summary>
    public enum ReportType
    {
        /// <summary>
        /// InventoryReport Report
        /// </summary>
        Inventory,

        /// <summary>
        /// Audit Report
        /// </summary>
        AuditReport,

        /// <summary>
        /// Usage Report
        /// </summary>
        UsageReport,

        /// <summary>
        /// Security Report
        /// </summary>
        SecurityReport,

        /// <summary>
        /// MigrationPlanningReport Report
        /// </summary>
        MigrationPlanningReport,

        /// <summary>
        /// PolicyReport Report
        /// </summary>
        PolicyReport,

        /// <summary>
        /// ConfigurationReport Report
        /// </summary>
        ConfigurationReport,

        /// <summary>
        /// LiveCompare Report
        /// </summary>
        LiveCompare
    }

    /// <summary>
    /// Defines the schedule export type.
    /// </summary>
    public enum ScheduleExportType
    {
        /// <summary>
        /// Export type is to export
        /// </summary>
        Export,

        /// <summary>
        /// Export type is to send email
        /// </summary>
        Email,

        /// <summary>
        /// Export type is publish report.
        /// </summary>
        Publish
    }

    /// <summary>
    /// Type of report - report/livecompare
    /// </summary>
    public enum ScheduleReportType
    {
        /// <summary>
        /// Report will be the type.
        /// </summary>
        Report,

        /// <summary>
        /// LiveCompare Report
        /// </summary>
        LiveCompare
    }

    /// <summary>
    /// Type of List
    /// </summary>
    public enum ListType
    {
        /// <summary>
        /// None
        /// </summary>
        None,

        /// <summary>
        /// List
        /// </summary>
        List,

        /// <summary>
        /// Library
        /// </summary>
        Library
    }
}
