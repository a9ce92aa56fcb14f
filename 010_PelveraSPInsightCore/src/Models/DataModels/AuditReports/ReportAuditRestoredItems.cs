/*
 * One restored item, with its URL, type and name as text, the time of the restore, who performed
 * it, and an integer jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportAuditRestoredItems
    {
        [Key]
        public int Id { get; set; }
        public string item_URL { get; set; }
        public string item_Type { get; set; }
        public string item_Name { get; set; }
        public DateTime occurred { get; set; }
        public string performed_By { get; set; }
        public int jobId { get; set; }
    }
}
