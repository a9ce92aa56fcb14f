/*
 * One settings change on a web, keeping the old and new settings as strings, the actor's name and
 * separate id, the time of the change, and an integer jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportAuditSettingsChanges
    {
        [Key]
        public int Id { get; set; }
        public string web_URL { get; set; }
        public string web_Title { get; set; }
        public string old_Settings { get; set; }
        public string new_Settings { get; set; }
        public DateTime occurred { get; set; }
        public string performed_By { get; set; }
        public string performed_By_Id { get; set; }
        public int jobId { get; set; }
    }
}
