/*
 * Builds the display row for a permission change on an audited location. It holds the event, the
 * affected group or user by ID, name and display name, the old and new permissions, a change
 * summary, and when and by whom. The constructor assigns all ten values directly from the data
 * row. The old, new and change columns are strings taken as given, so no comparison or diff is
 * computed here.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditPermissionChangesView
    {
        public ReportAuditPermissionChangesView(ReportAuditPermissionChanges AuditPermChange)
        {
            try
            {
                // Null input leaves every string null and occurred at DateTime.MinValue.
                if (AuditPermChange != null)
                {
                    audit_URL = AuditPermChange.audit_URL;
                    // Event is capitalised, unlike the other members. It is a plain string
                    // property, not a C# event, and the source member uses the same spelling.
                    Event = AuditPermChange.Event;
                    // The ID and the name of the group or user are assigned independently from two
                    // separate source members.
                    group_Or_Users_ID = AuditPermChange.group_Or_Users_ID;
                    group_Or_Users = AuditPermChange.group_Or_Users;
                    display_Name = AuditPermChange.display_Name;
                    old_Permission = AuditPermChange.old_Permission;
                    new_Permission = AuditPermChange.new_Permission;
                    changes_In_Permission = AuditPermChange.changes_In_Permission;
                    occurred = AuditPermChange.occurred;
                    performed_By = AuditPermChange.performed_By;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("Audit Url")]
        public string audit_URL { get; set; }
        [DisplayName("Event")]
        public string Event { get; set; }
        [DisplayName("Groups/Users ID")]
        public string group_Or_Users_ID { get; set; }
        [DisplayName("Groups/Users")]
        public string group_Or_Users { get; set; }
        [DisplayName("Display Name")]
        public string display_Name { get; set; }
        [DisplayName("Old Permission")]
        public string old_Permission { get; set; }
        [DisplayName("New Permission")]
        public string new_Permission { get; set; }
        [DisplayName("Changes In Permission")]
        public string changes_In_Permission { get; set; }
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }

    }
}
