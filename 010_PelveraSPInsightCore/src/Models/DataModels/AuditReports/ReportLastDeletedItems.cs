/*
 * One deleted item, holding its URL and name, the users who deleted, created and last modified it
 * with matching times, its size, and jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportLastDeletedItems
    {
        [Key]
        public int Id { get; set; }
        public string item_URL { get; set; }
        public string item_Name { get; set; }
        public string deleted_By_UserName { get; set; }
        public string deleted_By_Display_Name { get; set; }
        /// <summary>
        /// These dates and the size are nullable, so a missing value is null rather than
        /// DateTime.MinValue or zero.
        /// </summary>
        public DateTime? deleted_Date { get; set; }
        public string created_By_UserName { get; set; }
        public DateTime? created_Date { get; set; }
        public string last_Modified_By_UserName { get; set; }
        public DateTime? last_Modified_Date { get; set; }
        public double? size { get; set; }
        public int jobId { get; set; }
    }
}
