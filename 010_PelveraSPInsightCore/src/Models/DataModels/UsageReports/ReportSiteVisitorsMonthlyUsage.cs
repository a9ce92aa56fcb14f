/*
 * Defines the row shape for monthly visitor usage: one user's last access date and total hits on
 * one web.
 */
using System;


using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportSiteVisitorsMonthlyUsage
    {
        /// <summary>
        /// Unlike ReportSiteHitsSummaryMonthlyUsage, this key is lower case and has no
        /// DatabaseGenerated attribute.
        /// </summary>
        [Key]
        public int id { get; set; }
        public int jobId { get; set; }
        public String webURL { get; set; }
        public String webTitle { get; set; }
        public String user { get; set; }
        public DateTime lastAccessedDate { get; set; }
        public int totalHits { get; set; }
    }
}
