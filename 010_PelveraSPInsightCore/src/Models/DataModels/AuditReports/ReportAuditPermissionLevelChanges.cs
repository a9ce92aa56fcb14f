/*
 * One permission-level change on a web, holding the event text, the audit location, the level's id
 * and name, the old and new base permissions, the time, the actor, and jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportAuditPermissionLevelChanges
    {
        [Key]
        public int Id { get; set; }
        public string web_URL { get; set; }
        public string web_Title { get; set; }
        public string Event { get; set; }
        public string audit_Location { get; set; }
        /// <summary>
        /// The level id is stored as text, not as a number.
        /// </summary>
        public string permission_Level_ID { get; set; }
        public string permission_Level { get; set; }
        public string old_Base_Permissions { get; set; }
        public string new_Base_Permissions { get; set; }
        public DateTime occurred { get; set; }
        public string performed_By { get; set; }
        public int jobId { get; set; }
    }
}
