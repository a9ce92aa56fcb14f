/*
 * Turns one web-application permission record into a two-column report row. A null record leaves
 * both columns null, and any copying exception is swallowed.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportWebApplicationUserPermissionsView
    {
        public ReportWebApplicationUserPermissionsView(DataModels.AuditReports.ReportWebApplicationUserPermissions WebApplicationUser)
        {
            try
            {
                if (WebApplicationUser != null)
                {
                    this.web_Application = WebApplicationUser.web_Application;
                    this.user_Permissions = WebApplicationUser.user_Permissions;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web Application")]
        public string web_Application { get; set; }

        /// <summary>
        /// The whole permission set is held as one string taken unchanged from the source. It is
        /// not split or parsed here.
        /// </summary>
        [DisplayName("User_Permissions")]
        public string user_Permissions { get; set; }   
    }
}
