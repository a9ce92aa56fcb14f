/*
 * Defines the row shape for a site usage summary report. Each instance holds one web's dates, list
 * and sub-web counts and storage, together with a user name, that user's hits and site-wide hit
 * and page view totals.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportSiteUsageSummary
    {
        [Key]
        public int Id { get; set; }
        public String Web_URL { get; set; }
        public String Web_Title { get; set; }
        public DateTime Created_Date { get; set; }
        public DateTime Modified_Date { get; set; }
        public int Number_Of_Sub_Webs { get; set; }
        public int Number_Of_Lists { get; set; }
        public int Number_Of_Lists_Items { get; set; }
        /// <summary>
        /// A double, so fractional storage figures are kept as given.
        /// </summary>
        public Double Storage { get; set; }
        public int Number_Of_Visited_Users { get; set; }
        /// <summary>
        /// User and User_Hits sit on the same row as the web totals, so several rows can repeat the
        /// same web figures.
        /// </summary>
        public String User { get; set; }
        public int User_Hits { get; set; }
        public int Total_Hits { get; set; }
        public int Total_Page_Views { get; set; }
        public int jobId { get; set; }
    }
}
