/*
 * Security report row for one permission entry on a web. It records whether the web is unique and
 * its unique ancestor, the group or user with account type, display name, description and owner,
 * the permission levels, and members packed into one text field.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportSitePermissions
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public string Web_URL { get; set; }
        public string Web_Title { get; set; }
        public string Unique { get; set; }
        public string Unique_Ancestor { get; set; }
        public string Groups_Or_Users { get; set; }
        public string Account_Type { get; set; }
        public string Display_Name { get; set; }
        public string Description { get; set; }
        public string Group_Owner { get; set; }
        public string Permission_Levels { get; set; }
        public string Members { get; set; }

    }
}
