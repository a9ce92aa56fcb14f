/*
 * Builds the display row for a group-membership change: which site, what action, which user, which
 * group, when and by whom. The constructor assigns all seven values from the matching members of
 * the data-model record, with no lookup or formatting. The DisplayName attributes give each
 * property its column label.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditGroupMemberChangesView
    {
        public ReportAuditGroupMemberChangesView(ReportAuditGroupMemberChanges auditGroupChange)    
        {
            try
            {
                // Null input is tolerated, and the object then has null strings and
                // DateTime.MinValue for occurred.
                if (auditGroupChange != null)
                {
                    web_URL = auditGroupChange.web_URL;
                    web_Title = auditGroupChange.web_Title;
                    action_Performed = auditGroupChange.action_Performed;
                    userName = auditGroupChange.userName;
                    group_Name = auditGroupChange.group_Name;
                    occurred = auditGroupChange.occurred;
                    performed_By = auditGroupChange.performed_By;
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
        [DisplayName("Action Performed")]
        public string action_Performed { get; set; }
        /// <summary>
        /// Kept separate from performed_By. The two are assigned from different source members, so
        /// they can hold different people.
        /// </summary>
        [DisplayName("User Name")]
        public string userName { get; set; }
        [DisplayName("Group Name")]
        public string group_Name { get; set; }
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }
    }
}
