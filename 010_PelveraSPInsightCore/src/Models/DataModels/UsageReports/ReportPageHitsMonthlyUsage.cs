/*
 * Report row giving total hits and the last accessed date for one page on a web, under a JobId;
 * the date is non-nullable.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportPageHitsMonthlyUsage
    {
        [Key]
        public Int32 id { get; set; }

        public Int32 jobId { get; set; }
        public string webURL {get; set;}
        public string webTitle {get; set;}
        public string PageURL {get; set;}
        public DateTime lastAccessedDate {get; set;}
        public Int32 totalHits {get; set;}
    }
}
