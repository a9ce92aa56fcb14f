/*
 * Security report row for one list item's permission entry: base template, item URL and name, the
 * group or user with its display name, and the permission levels, grouped by jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportListItemSecurity
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public string Base_Template { get; set; }
        public string Item_URL { get; set; }
        public string Item_Name { get; set; }
        public string Groups_Or_Users { get; set; }
        public string Display_Name { get; set; }
        public string Permission_Levels { get; set; }
    }
}
