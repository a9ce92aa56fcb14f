/*
 * Security report row for one site group's settings on a web. It records the group name and
 * whether it inherits permissions, plus view and edit membership, join or leave and auto-accept
 * options and permission levels, all as text.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportSiteGroupSettings
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public string Web_URL { get; set; }
        public string Web_Title { get; set; }
        public string Group_Name { get; set; }
        public string Inherit_Permissions { get; set; }
        public string View_Membership { get; set; }
        public string Edit_Membership { get; set; }
        public string Join_Or_Leave_Group { get; set; }
        public string Auto_Accept { get; set; }
        public string Permission_Levels { get; set; }
    }
}
