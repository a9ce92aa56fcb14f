/*
 * Security report row for a user listed as disabled in AD: login, display name, email, job title
 * and a permission count stored as text.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportDisabledUsersInAD
    {
        [Key]
        public int Id { get; set; }
        public string Login_Name { get; set; }
        public string Display_Name { get; set; }
        public string EMail { get; set; }
        public string Job_Title { get; set; }
        public string Permissions_Count { get; set; }
        public int jobId { get; set; }
    }
}
