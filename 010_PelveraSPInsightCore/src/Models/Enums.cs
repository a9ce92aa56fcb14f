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
        LiveCompare,
        // Members the callers in 001, 004 and 010 use.
        AC,
        ADReports,
        AccountAuditHistory,
        ActiveDirectory,
        Activity_Reports,
        Additional,
        ApplicationPages,
        Audit,
        AuditOrCompliance,
        Audit_Reports,
        Broken_Links,
        CR,
        CollectContentTypeUtilization,
        CollectPeopleAndGroups,
        CollectSiteAssets,
        CollectStructure,
        CollectTaxonomyTermUtilization,
        CollectUserProperty,
        Compliance,
        Config,
        Configuration,
        Configuration_Reports,
        Discovery,
        EMail,
        Empty,
        FarmEnvironment,
        Favourites,
        FileAuditHistory,
        FolderAuditHistory,
        FolderShare,
        GapAnalysis,
        IR,
        InventoryReport,
        ItemAuditHistory,
        LastRunReport,
        Library_Columns,
        ListAuditHistory,
        List_all_items_Actual_properties,
        List_all_properties,
        Migration,
        MigrationPlanning,
        Miration,
        PR,
        Page_Layouts,
        Permission,
        Permissions,
        Policy,
        Policy_Reports,
        Policy_Usage_Dashboard,
        Report,
        SPInventory,
        SR,
        Security,
        Security_Reports,
        ServerEnvironment,
        ServerMachine,
        SiteAuditHistory,
        SiteCollection,
        SiteCollectionInventory,
        SnapShot,
        TEST_REPORT,
        UR,
        Usage,
        User_Profile_Properties,
        UserugeReport,
        Web,
        WebApplication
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
        Library,
        // A snapshot's list source (TakeSnapShot, the history pages): a calendar list, any
        // other list, a document library, or folders.
        OutLook, ContentList, DocumentLibrary, Folders,
        // The publishing pages and style libraries, which the task list groups on their own.
        PagesLibrary, StyleLibrary,
        // The report options' browse tree: a document library or the recycle bin picked as the source.
        DOCLIB_LIST, RECYCLEBIN
    }
}
