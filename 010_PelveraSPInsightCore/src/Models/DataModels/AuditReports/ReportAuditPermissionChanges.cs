/*
 * One permission-change audit entry, identified by the [Key]-marked Id. It holds the event text,
 * the affected group or user with its id and display name, the old and new permission values, the
 * time, the actor, and jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportAuditPermissionChanges
    {
        [Key]
        public int Id { get; set; }
        public string audit_URL { get; set; }
        public string Event { get; set; }
        public string group_Or_Users_ID { get; set; }
        public string group_Or_Users { get; set; }
        public string display_Name { get; set; }
        public string old_Permission { get; set; }
        public string new_Permission { get; set; }
        public string changes_In_Permission { get; set; }
        public DateTime occurred { get; set; }
        public string performed_By { get; set; }
        public int jobId { get; set; }
    }
}
