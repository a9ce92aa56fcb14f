/*
 * Holds one web application and its user permissions as a single string, with an integer jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportWebApplicationUserPermissions
    {
        [Key]
        public int Id { get; set; }
        public string web_Application { get; set; }
        public string user_Permissions { get; set; }
        public int jobId { get; set; }
    }
}
