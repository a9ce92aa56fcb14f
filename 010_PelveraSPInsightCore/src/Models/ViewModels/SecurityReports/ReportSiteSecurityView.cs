/*
 * Flattens one site-security report record into a display row of eleven string properties. Each
 * property is labelled with DisplayName so a bound grid or property view shows readable headers.
 * Nothing is computed or checked beyond the null test on the record. The row shows exactly the
 * text the record held at construction time.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

using Pelvera.SPInsight.Core.Models.DataModels.SecurityReports;
using Pelvera.SharePoint.Remoting;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    public class ReportSiteSecurityView
    {
        /// <summary>
        /// Every property is a string, including the yes/no settings such as Allow_Anonymous_Access
        /// and Request_Access_Enabled. The object therefore does no parsing or formatting of its
        /// own and shows whatever text the record supplies, so a null there stays null here.
        /// </summary>
        public ReportSiteSecurityView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSiteSecurity siteSec)
        {
            try
            {
                // With a null record every property stays null and the caller still gets a row
                // object rather than an exception.
                if (siteSec != null)
                {
                    Web_URL = siteSec.Web_URL;
                    Web_Title = siteSec.Web_Title;
                    Allow_Anonymous_Access = siteSec.Allow_Anonymous_Access;
                    Anonymous_State = siteSec.Anonymous_State;
                    Allow_Unsafe_Updates = siteSec.Allow_Unsafe_Updates;
                    Authentication_Mode = siteSec.Authentication_Mode;
                    Has_External_Security_Provider = siteSec.Has_External_Security_Provider;
                    Inherits_Role_Assignments = siteSec.Inherits_Role_Assignments;
                    Inherits_Role_Definitions = siteSec.Inherits_Role_Definitions;
                    Request_Access_Enabled = siteSec.Request_Access_Enabled;
                    Request_Access_Email = siteSec.Request_Access_Email;
                }
            }
            catch (Exception ex)
            {

            }
        }

        /// <summary>
        /// Properties with the same name in the sibling report views carry the same labels, so
        /// grids of different reports show matching headers for URL and title.
        /// </summary>
        [DisplayName("Web URL")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Allow Anonymous Access")]
        public string Allow_Anonymous_Access { get; set; }

        [DisplayName("Anonymous State")]
        public string Anonymous_State { get; set; }

        [DisplayName("Allow Unsafe Updates")]
        public string Allow_Unsafe_Updates { get; set; }

        [DisplayName("Authentication Mode")]
        public string Authentication_Mode { get; set; }

        [DisplayName("Has External Security Provider")]
        public string Has_External_Security_Provider { get; set; }

        [DisplayName("Inherits RoleAssignments")]
        public string Inherits_Role_Assignments { get; set; }

        [DisplayName("Inherits RoleDefinitions")]
        public string Inherits_Role_Definitions { get; set; }

        [DisplayName("Request Access Enabled")]
        public string Request_Access_Enabled { get; set; }

        [DisplayName("Request Access Email")]
        public string Request_Access_Email { get; set; }
    }
}
