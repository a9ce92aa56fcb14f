/*
 * Defines the row shape for a monthly hits summary, with one web's URL, title and total hits per
 * row.
 */
using System;

using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportSiteHitsSummaryMonthlyUsage
    {
        /// <summary>
        /// Identity generation means the database assigns Id on insert, so new rows are created
        /// with it left at 0.
        /// </summary>
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public int Id { get; set; }
        public int jobId { get; set; }
        public String webURL { get; set; }
        public String webTitle { get; set; }
        public int totalHits { get; set; }
    }
}
