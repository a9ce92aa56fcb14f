/*
 * One modified item, holding its URL and name, the modifier's login and display names, the
 * modification time, its size, and jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportLastModifiedItems
    {
        [Key]
        public int Id { get; set; }
        public string item_URL { get; set; }
        public string item_Name { get; set; }
        public string modified_By_UserName { get; set; }
        public string modified_By_Display_Name { get; set; }
        /// <summary>
        /// This is not nullable, so a time that is never set reads as DateTime.MinValue.
        /// </summary>
        public DateTime modified_Date { get; set; }
        public double size { get; set; }
        public int jobId { get; set; }
    }
}
