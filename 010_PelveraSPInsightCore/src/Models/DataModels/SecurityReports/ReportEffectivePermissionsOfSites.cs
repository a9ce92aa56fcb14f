/*
 * Security report row giving one user or group's effective permission on a site. It records the
 * web URL and title, account type, inheritance source, permission levels and a description,
 * grouped by jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportEffectivePermissionsOfSites
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public string User_Or_Group { get; set; }
        public string Display_Name { get; set; }
        public string Web_URL { get; set; }
        public string Web_Title { get; set; }
        public string Account_Type { get; set; }
        public string Permission_Inherited_From { get; set; }
        public string Permission_Levels { get; set; }
        public string Description { get; set; }
    }
}
