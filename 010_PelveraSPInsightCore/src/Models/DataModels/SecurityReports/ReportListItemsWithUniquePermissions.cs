/*
 * Security report row for a list item with unique permissions: URL, name, created and modified
 * dates, plus the group or user, display name and permission levels, tied to a job.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportListItemsWithUniquePermissions
    {
        [Key]
        public int Id { get; set; }
        public string Item_URL { get; set; }
        public string Item_Name { get; set; }
        public DateTime Created_Date { get; set; }
        public DateTime Modified_Date { get; set; }
        public string Group_Or_Users { get; set; }
        public string Display_Name { get; set; }
        public string Permission_Levels { get; set; }
        public int jobId { get; set; }
    }
}
