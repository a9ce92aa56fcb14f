/*
 * Row of the checked-in items audit report: item URL, type and name, when it happened, who
 * performed it, and the job that produced it, keyed by Id.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    /// <summary>
    /// Entity mapping class for Audits--> Checked In Items
    /// </summary>
    public class ReportAuditCheckedInItems
    {
        [Key]
        public int Id { get; set; }
        public String item_URL { get; set; }
        public String item_Type { get; set; }
        public String item_Name { get; set; }
        public DateTime occurred { get; set; }
        public String performed_By { get; set; }
        public int jobId { get; set; }
    }
}
