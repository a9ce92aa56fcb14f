/*
 * Security report row for an account holding limited-access permissions: login, display name,
 * account type, email, job title and permission count as text, tied to a job.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportLimitedAccessPermissions
    {
        [Key]
        public int Id { get; set; }
        public string Login_Name { get; set; }
        public string Display_Name { get; set; }
        public string Account_Type { get; set; }
        public string EMail { get; set; }
        public string Job_Title { get; set; }
        public string Permissions_Count { get; set; }
        public int jobId { get; set; }
    }
}
