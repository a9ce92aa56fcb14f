/*
 * One search audit entry, holding the web's URL and title, the query text and its scope, when the
 * search ran, who ran it, and jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportAuditSearch
    {
        [Key]
        public int Id { get; set; }
        public string web_URL { get; set; }
        public string web_Title { get; set; }
        public string query { get; set; }
        public string search_Scope { get; set; }
        public DateTime occurred { get; set; }
        public string performed_By { get; set; }
        public int jobId { get; set; }
    }
}
