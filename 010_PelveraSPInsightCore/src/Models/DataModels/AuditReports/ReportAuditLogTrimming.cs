/*
 * A plain data row for one log-trimming audit entry: the web's URL and title, how many rows were
 * deleted, two timestamps, the acting user's name and separate id, and an integer jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportAuditLogTrimming
    {
        [Key]
        public int Id { get; set; }
        public string web_URL { get; set; }
        public string web_Title { get; set; }
        public int number_Of_Rows_Deleted { get; set; }
        public DateTime date_Last_Deleted { get; set; }
        public DateTime occurred { get; set; }
        public string performed_By { get; set; }
        public string performed_By_Id { get; set; }
        public int jobId { get; set; }
    }
}
