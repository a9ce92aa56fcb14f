/*
 * One page-visit audit entry, holding the web's URL and title, the page URL, when the visit
 * happened, who made it, and an integer jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportAuditPageVisits
    {
        [Key]
        public int Id { get; set; }
        public string web_URL { get; set; }
        public string web_Title { get; set; }
        public string page_Url { get; set; }
        public DateTime occurred { get; set; }
        public string performed_By { get; set; }
        public int jobId { get; set; }
    }
}
