/*
 * Presents one change to a permission level: the site, event, audit location, the level's ID and
 * name, its base permissions before and after, and when and by whom. The constructor assigns the
 * ten values from the data-model row without translation. The base-permission columns therefore
 * show whatever string form the source holds.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;


namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditPermissionLevelChangesView
    {
        public ReportAuditPermissionLevelChangesView(ReportAuditPermissionLevelChanges AuditPermLevel)
        {
            try
            {
                // Null input is accepted and leaves nulls, plus DateTime.MinValue for occurred.
                if (AuditPermLevel != null)
                {
                    web_URL = AuditPermLevel.web_URL;
                    web_Title = AuditPermLevel.web_Title;
                    Event = AuditPermLevel.Event;
                    audit_Location = AuditPermLevel.audit_Location;
                    // The source member is permission_Level_ID and this property is
                    // permission_Level_Id. The casing differs on each side, so a rename must
                    // update both.
                    permission_Level_Id = AuditPermLevel.permission_Level_ID;
                    permission_Level = AuditPermLevel.permission_Level;
                    // Old and new base permissions are kept as two strings side by side. Working
                    // out the difference between them is left to whoever reads the report.
                    old_Base_Permissions = AuditPermLevel.old_Base_Permissions;
                    new_Base_Permissions = AuditPermLevel.new_Base_Permissions;
                    occurred = AuditPermLevel.occurred;
                    performed_By = AuditPermLevel.performed_By;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("Web Url")]
        public string web_URL { get; set; }
         [DisplayName("Web Title")]
        public string web_Title { get; set; }
        [DisplayName("Event")]
        public string Event { get; set; }
        [DisplayName("Audit Location")]
        public string audit_Location { get; set; }
        [DisplayName("Permission Level ID")]
        public string permission_Level_Id { get; set; }
        [DisplayName("Permission Level")]
        public string permission_Level { get; set; }
        [DisplayName("Old Base Permissions")]
        public string old_Base_Permissions { get; set; }
        [DisplayName("New Base Permissions")]
        public string new_Base_Permissions { get; set; }
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }
    }
}
