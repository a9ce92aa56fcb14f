/*
 * Links one object, given by its URL and title, to a user's name, login and email address, with a
 * type string and an integer jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportSharePointObjectsUserPerm
    {
        [Key]
        public int Id { get; set; }
        public string URL { get; set; }
        public string Title { get; set; }
        public string User_Name { get; set; }
        public string User_LoginName { get; set; }
        public string Email_Address { get; set; }
        public string Type { get; set; }
        public int jobId { get; set; }
    }
}
