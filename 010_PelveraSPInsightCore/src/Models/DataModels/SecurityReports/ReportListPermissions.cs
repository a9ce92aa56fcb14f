/*
 * Security report row for one permission entry on a list. It records the list URL, template and
 * name, the account type, the group or user with display and full name, designation, company,
 * description, group owner and permission levels, plus group members as one string. Rows share
 * jobId per run.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportListPermissions
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public string List_URL { get; set; }
        public string Base_Template { get; set; }
        public string List_Name { get; set; }
        public string Account_Type { get; set; }
        public string Groups_Or_Users { get; set; }
        public string Display_Name { get; set; }
        public string Full_Name { get; set; }
        public string Designation { get; set; }
        public string Company_Name { get; set; }
        public string Description { get; set; }
        public string Group_Owner { get; set; }
        public string Permission_Levels { get; set; }
        /// <summary>
        /// All members of a group are packed into this one text field.
        /// </summary>
        public string  Group_Members { get; set; }
    }
}
