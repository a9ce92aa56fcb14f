/*
 * Defines the row shape for a stale sites report: one web's URL, title, size, creation, last
 * modification and last visit.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportStaleSites
    {
        [Key]
        public int Id { get; set; }
        public String Web_URL { get; set; }
        public String Web_Title { get; set; }
        public Double Size { get; set; }
        public DateTime Created_Date { get; set; }
        /// <summary>
        /// Lower case at the start, unlike its siblings; queries and mappings must use the name
        /// exactly as written.
        /// </summary>
        public String created_By { get; set; }
        public DateTime Last_Modified_Date { get; set; }
        public DateTime? LastVisitedDate { get; set; }
        public String LastVisitedBy { get; set; }
        public int jobId { get; set; }
    }
}
