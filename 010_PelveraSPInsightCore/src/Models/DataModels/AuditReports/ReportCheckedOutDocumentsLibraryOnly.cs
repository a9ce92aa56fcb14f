/*
 * One checked-out document, holding its URL, its creator and creation time, its size as a double,
 * who checked it out and when, its status text, and jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportCheckedOutDocumentsLibraryOnly
    {
        [Key]
        public int Id { get; set; }
        public string item_URL { get; set; }
        public string created_By { get; set; }
        public DateTime created_Date { get; set; }
        public double size { get; set; }
        public string checked_Out_By { get; set; }
        public DateTime checked_Out_Date { get; set; }
        public string check_Out_Status { get; set; }
        public int jobId { get; set; }
    }
}
