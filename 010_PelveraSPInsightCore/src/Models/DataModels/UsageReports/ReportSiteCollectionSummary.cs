/*
 * Defines the row shape for a site collection summary report. Each instance holds the owners,
 * counts, audit trimming settings, content database name and four timestamps for one site
 * collection URL within a web application.
 */
using System;

using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportSiteCollectionSummary
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public String Web_Application { get; set; }
        public String Site_URL { get; set; }
        /// <summary>
        /// All four dates here are non-nullable DateTime, so an unset one holds DateTime.MinValue;
        /// code that reads them cannot test for null.
        /// </summary>
        public DateTime Created_Date { get; set; }
        public DateTime Last_Item_Modified_Date { get; set; }
        public DateTime Last_Content_Modified_Date { get; set; }
        public DateTime Last_Security_Modified_Date { get; set; }
        public String Primary_Owner_Name { get; set; }
        public String Primary_Owner_Display_Name { get; set; }
        public String Primary_Owner_Email { get; set; }
        public String Secondary_Owner_Name { get; set; }
        public String Secondary_Owner_Display_Name { get; set; }
        public String Secondary_Owner_Email { get; set; }
        public int Number_Of_Sub_Webs { get; set; }
        public int Number_Of_Users { get; set; }
        public int Number_Of_Groups { get; set; }
        public int Number_Of_Alerts { get; set; }
        /// <summary>
        /// The audit trimming flag and retention period are plain strings, not bool or number, so
        /// they keep whatever text was written and are never range-checked.
        /// </summary>
        public String Automatically_Trim_The_Audit_Log { get; set; }
        public String Audit_Log_Trimming_Retention_Period { get; set; }
        public String Content_Database_Name { get; set; }
    }
}
