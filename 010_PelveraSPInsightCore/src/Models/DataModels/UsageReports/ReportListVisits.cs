/*
 * Report row for one visit to a list item: the item, the visit URL, the action, who visited and
 * when, with nullable visit counts under a JobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportListVisits
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string Item_URL { get; set; }
        public string Item_ID { get; set; }
        /// <summary>
        /// Total_Visit_Count and Visit_Count may be null, meaning no count was stored, which
        /// differs from 0.
        /// </summary>
        public Nullable<Int32> Total_Visit_Count { get; set; }
        public string Item_Name { get; set; }
        public string Item_Visit_URL { get; set; }
        public Nullable<Int32> Visit_Count { get; set; }
        public string Action { get; set; }
        public string Visited_By { get; set; }
        public DateTime Visited_On { get; set; }
    }
}
