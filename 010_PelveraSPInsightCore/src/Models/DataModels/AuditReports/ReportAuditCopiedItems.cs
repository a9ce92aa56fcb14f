/*
 * Row of the copied items audit report, pairing source URL and item name with destination URL and
 * item name, plus item type, time, performer and job id, keyed by Id.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    /// <summary>
    /// Entity mapping class for Audits--> Copied Items
    /// </summary>
    public class ReportAuditCopiedItems
    {
        [Key]
        public int Id { get; set; }
        public String source_URL { get; set; }
        public String source_Item_Name { get; set; }
        public String destination_URL { get; set; }
        public String destination_Item_Name { get; set; }
        public String item_Type { get; set; }
        public DateTime occurred { get; set; }
        public String performed_By { get; set; }
        public int jobId { get; set; }
    }
}
