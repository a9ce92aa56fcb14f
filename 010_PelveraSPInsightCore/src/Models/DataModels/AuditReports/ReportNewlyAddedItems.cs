/*
 * One newly added item, holding its URL and name, the creator's login and display names, the
 * creation time, its size, and jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportNewlyAddedItems
    {
        [Key]
        public int Id { get; set; }
        public string item_URL { get; set; }
        public string item_Name { get; set; }
        public string created_By_UserName { get; set; }
        public string created_By_Display_Name { get; set; }
        public DateTime created_Date { get; set; }
        /// <summary>
        /// This is a double, so a size that is never set reads as zero.
        /// </summary>
        public double size { get; set; }
        public int jobId { get; set; }
    }
}
