/*
 * Row of the custom events audit report: item URL, type and name, event name and data, time,
 * performer name and performer id, and job id, keyed by Id.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
   public class ReportAuditCustomEvents
    {
        [Key]
        public int Id { get; set; }
        public String item_URL { get; set; }
        public String item_Type { get; set; }
        public String item_Name { get; set; }
        public String event_Name { get; set; }
        public String event_Data { get; set; }
        public DateTime occurred { get; set; }
        public String performed_By { get; set; }
        public String performed_By_Id { get; set; }
        public int jobId { get; set; }
    }
}
