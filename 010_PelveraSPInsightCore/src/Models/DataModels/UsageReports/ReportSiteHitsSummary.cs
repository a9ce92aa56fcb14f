/*
 * Defines the row shape for a site hits summary report, giving one web's total hits and the hits
 * on a recent day.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportSiteHitsSummary
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public String Web_URL { get; set; }
        public String Web_Title { get; set; }
        public int Total_Hits { get; set; }
        /// <summary>
        /// Nullable, so a web with no recent day keeps null here while Recent_Day_Hits stays at 0.
        /// </summary>
        public DateTime? Recent_Day { get; set; }
        public int Recent_Day_Hits { get; set; }
    }
}
