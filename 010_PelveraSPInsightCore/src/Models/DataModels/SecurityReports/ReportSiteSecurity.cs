/*
 * Security report row with a web's security settings. It records anonymous access and state,
 * unsafe updates, authentication mode, external provider, whether role assignments and definitions
 * are inherited, and request-access settings with their email. Every value is text, and jobId ties
 * the row to its run.
 */
using System.ComponentModel.DataAnnotations;
using Microsoft.SharePoint.Client;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportSiteSecurity
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public string Web_URL { get; set; }
        public string Web_Title { get; set; }
        public string Allow_Anonymous_Access { get; set; }
        public string Anonymous_State { get; set; }
        public string Allow_Unsafe_Updates { get; set; }
        public string Authentication_Mode { get; set; }
        public string Has_External_Security_Provider { get; set; }
        public string Inherits_Role_Assignments { get; set; }
        public string Inherits_Role_Definitions { get; set; }
        public string Request_Access_Enabled { get; set; }
        /// <summary>
        /// The request-access email is stored as plain text, with no format enforced here.
        /// </summary>
        public string Request_Access_Email { get; set; }
    }
}
