/*
 * Report row giving total hits for one list on a web under a JobId, keyed by an integer id; unlike
 * ReportListHits it carries no date.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportListHitsMonthlyUsage
    {
        [Key]
        public Int32 id { get; set; }   

        public Int32 jobId { get; set; }
        public string webURL { get; set; }
        public string webTitle { get; set; }
        public string listURL { get; set; }
        public string listName { get; set; }
        public Int32 totalHits	 { get; set; }
        
        
    }
}
