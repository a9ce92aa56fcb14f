/*
 * Security report row for a list with unique permissions: URL, title, the group or user with
 * display name, and a description, tied to a job.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportListsWithUniquePermissions
    {
        [Key]
        public int Id { get; set; }
        public string List_URL { get; set; }
        public string List_Title { get; set; }
        public string Groups_Or_Users { get; set; }
        public string Display_Name { get; set; }
        public string Description { get; set; }
        public int jobId { get; set; }
    }
}
