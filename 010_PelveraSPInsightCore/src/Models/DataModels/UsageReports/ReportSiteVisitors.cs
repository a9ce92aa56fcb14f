/*
 * Defines the row shape for a site visitors report: one user's total hits and recent-day hits on
 * one web.
 */
using System;


using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportSiteVisitors
    {
        [Key]
        public int Id { get; set; }
        public String Web_URL { get; set; }
        public String Web_Title { get; set; }
        public String User { get; set; }
        public int Total_Hits { get; set; }
        /// <summary>
        /// Nullable, so a visitor with no recent day keeps null while Recent_Day_Hits stays 0.
        /// </summary>
        public DateTime? Recent_Day { get; set; }
        public int Recent_Day_Hits { get; set; }
        public int jobId { get; set; }
    }
}
