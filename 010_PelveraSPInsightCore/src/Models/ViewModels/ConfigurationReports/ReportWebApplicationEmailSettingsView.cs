/*
 * Copies the four outgoing-mail settings of one web application from a
 * ReportWebApplicationEmailSettings record into a labelled display row. A null record leaves all
 * four strings null. Any exception during copying is ignored, which leaves later properties null.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportWebApplicationEmailSettingsView
    {
        public ReportWebApplicationEmailSettingsView(ReportWebApplicationEmailSettings webAppEmail)
        {
            try
            {
                if (webAppEmail != null)
                {
                    this.Web_Application = webAppEmail.Web_Application;
                    // Addresses and the server name are copied verbatim as strings, and no format
                    // validation happens here.
                    this.From_Address = webAppEmail.From_Address;
                    this.Reply_To_Address = webAppEmail.Reply_To_Address;
                    this.Outbound_SMTP_Server = webAppEmail.Outbound_SMTP_Server;
                }
            }
            catch (Exception ex) { }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("From Address")]
        public string From_Address { get; set; }

        [DisplayName("Reply To Address")]
        public string Reply_To_Address { get; set; }

        [DisplayName("Outbound SMTP Server")]
        public string Outbound_SMTP_Server { get; set; }
    }
}
