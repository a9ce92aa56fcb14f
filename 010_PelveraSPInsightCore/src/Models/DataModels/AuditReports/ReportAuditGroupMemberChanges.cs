/*
 * Row of the group member changes audit report: web URL and title, the action, the affected user
 * and group, when and by whom, and the job id, keyed by Id.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
   public class ReportAuditGroupMemberChanges
   {
        [Key]
        public int Id { get; set; }
        public String web_URL { get; set; }
        public String web_Title { get; set; }
        public String action_Performed { get; set; }
        public String userName { get; set; }
        public String group_Name { get; set; }
        public DateTime occurred { get; set; }
        public String performed_By { get; set; }
        public int jobId { get; set; }
   }
}
