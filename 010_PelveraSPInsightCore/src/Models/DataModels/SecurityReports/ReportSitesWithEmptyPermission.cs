/*
 * Security report row for a site reported with empty permissions. It records URL, title, created
 * and modified dates, subweb and list counts, size and description, tied to a job.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportSitesWithEmptyPermission
    {
        [Key]
        public int Id { get; set; }
        public string Web_URL { get; set; }
        public string Web_Title { get; set; }
        public DateTime Created_Date { get; set; }
        public DateTime Modified_Date { get; set; }
        public int Number_Of_SubWebs { get; set; }
        public int Number_Of_Lists { get; set; }
        /// <summary>
        /// Size is a non-nullable double, so an unread size stores 0; the unit is not fixed here.
        /// </summary>
        public double Size { get; set; }
        public string Description { get; set; }
        public int jobId { get; set; }
    }
}
