/*
 * Security report row for a list item reported with empty permissions: URL, name, and created and
 * modified dates, tied to a job.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportListItemsWithEmptyPermission
    {
        [Key]
        public int Id { get; set; }
        public string Item_URL { get; set; }
        public string Item_Name { get; set; }
        /// <summary>
        /// Non-nullable dates default to DateTime.MinValue when unset.
        /// </summary>
        public DateTime Created_Date { get; set; }
        public DateTime Modified_Date { get; set; }
        public int jobId { get; set; }
    }
}
