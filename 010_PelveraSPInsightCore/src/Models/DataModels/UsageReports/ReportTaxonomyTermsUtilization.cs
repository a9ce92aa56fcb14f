/*
 * Defines the row shape for a taxonomy term utilization report. Each instance places one term
 * within its store, group, set and path, and gives its usage count.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportTaxonomyTermsUtilization
    {
        [Key]
        public int Id { get; set; }
        public String Term_Path { get; set; }
        public String Term { get; set; }
        public String Term_ID { get; set; }
        public String Term_Store { get; set; }
        public String Group { get; set; }
        public String Term_Set { get; set; }
        /// <summary>
        /// A nullable double, so a row can hold no count at all, which is not the same as 0.
        /// </summary>
        public Double? Term_Usage_Count { get; set; }

        public int jobId { get; set; }
    }
}
