using System;
using System.Web;


namespace BririVan.Communication
{
    /// <summary>
    /// Represent the report type information
    /// </summary>
    public enum ReportType
    {
        /// <summary>
        /// Represent the Environment Inventory report
        /// </summary>
        InventoryReport,
        /// <summary>
        /// Represent the Object Audit report
        /// </summary>
        AuditReport,
        /// <summary>
        /// Represent the Security report
        /// </summary>
        SecurityReport,
        /// <summary>
        /// Represent the Usage report
        /// </summary>
        UsageReport,
        /// <summary>
        /// Represent the Live Compare report
        /// </summary>
        LiveCompare
    }
}
