/*
 * Security report row for a list reported with empty permissions: URL, title, created and modified
 * dates, item count and description, tied to a job.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportListsWithEmptyPermission
    {
        [Key]
        public int Id { get; set; }
        public string List_URL { get; set; }
        public string List_Title { get; set; }
        public DateTime Created_Date { get; set; }
        public DateTime Modified_Date { get; set; }
        /// <summary>
        /// Non-nullable int, so an unread count stores 0.
        /// </summary>
        public int Number_Of_ListItems { get; set; }
        public string Description { get; set; }
        public int jobId { get; set; }


    }
}
