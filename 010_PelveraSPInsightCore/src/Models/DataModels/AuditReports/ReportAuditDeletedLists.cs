/*
 * Row of the deleted lists audit report: the web's URL and title, the deleted list's name, when
 * and by whom, and the job id, keyed by Id.
 */
using System;

using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    /// <summary>
    /// Entity mapping class for Audits--> Deleted Lists
    /// </summary>
    public class ReportAuditDeletedLists
    {
        [Key]
        public int Id { get; set; }
        public String web_URL { get; set; }
        public String web_Title { get; set; }
        public String deleted_List { get; set; }
        public DateTime occurred { get; set; }
        public String performed_By { get; set; }
        public int jobId { get; set; }
    }
}
