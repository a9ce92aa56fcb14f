/*
 * Defines the row shape for a taxonomy terms details report. Each instance links an item URL, its
 * list and column to a term ID.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportTaxonomyTermsDetails
    {
        [Key]
        public int Id { get; set; }
        public String URL { get; set; }
        public String Title { get; set; }
        public String Content_Type { get; set; }
        public String List_URL { get; set; }
        public String Column_Name { get; set; }
        /// <summary>
        /// A string with the same name and type as in ReportTaxonomyTermsUtilization, so matching
        /// the two compares text.
        /// </summary>
        public String Term_ID { get; set; }
        public int jobId { get; set; }
    }
}
