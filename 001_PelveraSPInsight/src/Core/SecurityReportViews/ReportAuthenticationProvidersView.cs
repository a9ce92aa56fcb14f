// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the authentication providers security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportAuthenticationProvidersView
    {
        public ReportAuthenticationProvidersView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportAuthenticationProviders record)
        {
            if (record != null)
            {
                Web_Application = record.Web_Application;
                Zone = record.Zone;
                Allow_Anonymous = record.Allow_Anonymous;
                Authentication_Mode = record.Authentication_Mode;
                Allow_Client_Object_Model_Requires_Use_Remote_APIs_Permission = record.Allow_Client_Object_Model_Requires_Use_Remote_APIs_Permission;
                Enable_Client_Integration = record.Enable_Client_Integration;
                Disable_Kerberos = record.Disable_Kerberos;
                Allow_Use_Basic_Authentication = record.Allow_Use_Basic_Authentication;
            }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Zone")]
        public string Zone { get; set; }

        [DisplayName("Allow Anonymous")]
        public string Allow_Anonymous { get; set; }

        [DisplayName("Authentication Mode")]
        public string Authentication_Mode { get; set; }

        [DisplayName("Allow Client Object Model Requires Use Remote APIs Permission")]
        public string Allow_Client_Object_Model_Requires_Use_Remote_APIs_Permission { get; set; }

        [DisplayName("Enable Client Integration")]
        public string Enable_Client_Integration { get; set; }

        [DisplayName("Disable Kerberos")]
        public string Disable_Kerberos { get; set; }

        [DisplayName("Allow Use Basic Authentication")]
        public string Allow_Use_Basic_Authentication { get; set; }
    }
}
