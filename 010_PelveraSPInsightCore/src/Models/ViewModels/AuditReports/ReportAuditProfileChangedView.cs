/*
 * Flattens one profile-change audit record for display: the list URL and name, content type name,
 * group name, when it was performed and by whom. The constructor assigns each value from the
 * same-named source member. Unlike most audit views here, the time property is performed_On rather
 * than occurred.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditProfileChangedView
    {
        public ReportAuditProfileChangedView(ReportAuditProfileChanged AuditProfile)
        {        
            try
            {
                // Null input leaves the strings null and performed_On at DateTime.MinValue.
                if (AuditProfile != null)
                {
                    // List_URL starts with a capital L on both sides, so it must be referenced
                    // with that exact casing.
                    List_URL = AuditProfile.List_URL;
                    list_Name = AuditProfile.list_Name;
                    content_Type_Name = AuditProfile.content_Type_Name;
                    group_Name = AuditProfile.group_Name;
                    performed_On = AuditProfile.performed_On;
                    performed_By = AuditProfile.performed_By;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("List Url")]
        public string List_URL { get; set; }
        [DisplayName("List Name")]
        public string list_Name { get; set; }
        [DisplayName("Content Type Name")]
        public string content_Type_Name { get; set; }
        [DisplayName("Group Name")]
        public string group_Name { get; set; }
        [DisplayName("Performed On")]
        public DateTime performed_On { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }
    }
}
