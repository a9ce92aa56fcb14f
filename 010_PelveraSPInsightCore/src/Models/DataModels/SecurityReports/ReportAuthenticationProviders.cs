/*
 * Security report row for one web application zone's authentication settings. It records anonymous
 * access, authentication mode, the remote-API permission requirement, client integration, Kerberos
 * and basic authentication, each as text, tied to a job.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportAuthenticationProviders
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        /// <summary>
        /// Underscored names map to column names as written under default conventions.
        /// </summary>
        public string Web_Application{ get; set; }
        public string Zone { get; set; }
        public string Allow_Anonymous { get; set; }
        public string Authentication_Mode { get; set; }
        public string Allow_Client_Object_Model_Requires_Use_Remote_APIs_Permission { get; set; }
        public string Enable_Client_Integration { get; set; }
        public string Disable_Kerberos { get; set; }
        public string Allow_Use_Basic_Authentication { get; set; }
    }
}
