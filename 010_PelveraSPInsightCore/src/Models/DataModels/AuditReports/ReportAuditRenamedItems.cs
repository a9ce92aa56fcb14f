/*
 * One rename inside a list, holding the list URL and name, the old and new names, when the rename
 * happened, who did it, and an integer jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportAuditRenamedItems
    {
        [Key]
        public int Id { get; set; }
        public string List_URL { get; set; }
        public string list_Name { get; set; }
        public string old_Name { get; set; }
        public string new_Name { get; set; }
        public DateTime occurred { get; set; }
        public string performed_By { get; set; }
        public int jobId { get; set; }
    }
}
