/*
 * Report row giving a list's total hits, its last accessed date and the hit count on that date,
 * under a JobId.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportListHits
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string List_Url { get; set; }
        public string List_Name { get; set; }
        public Int32 Total_Hits { get; set; }
        /// <summary>
        /// The date column type tells the mapper to store only the calendar date, so any time of
        /// day set on Last_Accessed_Date is not kept in the column.
        /// </summary>
        [Column(TypeName = "date")]
        public DateTime? Last_Accessed_Date { get; set; }
        public Int32 Last_Accessed_Date_Hits { get; set; }
    }
}
