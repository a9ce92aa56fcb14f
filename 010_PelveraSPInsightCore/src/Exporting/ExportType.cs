namespace Pelvera.SPInsight.Core.Exporting
{
    using System.Windows.Forms;
    using System.Xml.XPath;
    using System.Xml.Xsl;

    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Presentation;
    using DocumentFormat.OpenXml.Spreadsheet;
    using Pelvera.SPInsight.Core.Common;

    /// <summary>
    /// Specifies the type of the export.
    /// </summary>
    public enum ExportType
    {
        /// <summary>
        /// snapshotViewer
        /// </summary>
        snapshotViewer,
        /// <summary>
        /// LiveCompareViewer
        /// </summary>
        LiveCompareViewer,
        /// <summary>
        /// reportviewerform
        /// </summary>
        reportviewerform,
        /// <summary>
        /// schedulereportform
        /// </summary>
        schedulereportform,
        /// <summary>
        /// Reports
        /// </summary>
        Reports,
        // Members the callers in 001, 004 and 010 use.
        ADReport,
        CustomFields,
        DataLoss,
        Farm,
        FarmExport,
        Generate,
        HTML,
        Inventory,
        InventoryATExport,
        InventoryExport,
        JCompareExport,
        LCResult,
        Library,
        LibrarySummaryExport,
        List,
        ListSummaryExport,
        LiveCompare,
        Report,
        SPObject,
        ScheduleReport,
        ScopeExport,
        Site,
        SiteSummaryExport,
        Sitecollection,
        SitecollectionSummaryExport,
        SwitchPage,
        TreeNode,
        TreenodeLibrary,
        TreenodeList,
        TreenodeSite,
        TreenodeSitecollection,
        TreenodeWebApplication,
        View,
        Webapplication,
        WebapplicationSummaryExport,
        XLSX
    }
}
