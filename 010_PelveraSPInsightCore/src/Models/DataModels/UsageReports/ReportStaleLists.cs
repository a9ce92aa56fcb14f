/*
 * Defines the row shape for a stale lists report: one list's URL, name, size, creator, last
 * modification and last visit.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportStaleLists
    {
        [Key]
        public int Id { get; set; }
        public String List_URL { get; set; }
        public String List_Name { get; set; }
        public Double Size { get; set; }
        public String Created_By { get; set; }
        public DateTime Last_Modified_Date { get; set; }
        /// <summary>
        /// Nullable, so a list with no recorded visit reads null, whereas Last_Modified_Date always
        /// holds a value.
        /// </summary>
        public DateTime? LastVisitedDate { get; set; }
        public String LastVisitedBy { get; set; }
        public int jobId { get; set; }
    }
}
