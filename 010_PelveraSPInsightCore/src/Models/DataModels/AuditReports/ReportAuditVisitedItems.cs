/*
 * One item visit, holding the item's URL, type and name and the time of the visit. It also keeps
 * the visitor's login plus display name, full name, designation and company, with an integer
 * jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportAuditVisitedItems
    {
        [Key]
        public int Id { get; set; }
        public string item_URL { get; set; }
        public string item_Type { get; set; }
        public string item_Name { get; set; }
        public DateTime occurred { get; set; }
        public string performed_By { get; set; }
        public string display_Name { get; set; }
        public string full_Name { get; set; }
        public string designation { get; set; }
        public string company_Name { get; set; }
        public int jobId { get; set; }
    }
}
