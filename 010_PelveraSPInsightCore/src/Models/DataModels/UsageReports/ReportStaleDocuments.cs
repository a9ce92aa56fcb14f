/*
 * Defines the row shape for a stale documents report. Each instance describes one item by its URL,
 * name, content type, size and authors, together with its last modification and last visit.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportStaleDocuments
    {
        [Key]
        public int Id { get; set; }
        public String Item_URL { get; set; }
        public String Item_Name { get; set; }
        public String Content_Type { get; set; }
        public Double Size { get; set; }
        public String Created_By { get; set; }
        public String Modified_By { get; set; }
        public DateTime Last_Modified_Date { get; set; }
        /// <summary>
        /// Nullable while Last_Modified_Date is not, so an item with no recorded visit keeps null
        /// here and LastVisitedBy may be null too.
        /// </summary>
        public DateTime? LastVisitedDate { get; set; }
        public String LastVisitedBy { get; set; }
        public int jobId { get; set; }
    }
}
