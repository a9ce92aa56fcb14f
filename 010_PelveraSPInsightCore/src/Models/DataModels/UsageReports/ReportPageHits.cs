/*
 * Report row for one file on a web, with its total hits, the Recent_Day date, which may be null,
 * and the hit count for that day.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportPageHits
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string Web_URL { get; set; }
        public string Web_Title { get; set; }
        public string File_URL { get; set; }
        public Int32 Total_Hits { get; set; }
        public Nullable<DateTime> Recent_Day { get; set; }
        public Int32 Recent_Day_Hits { get; set; }
        
    }
}
