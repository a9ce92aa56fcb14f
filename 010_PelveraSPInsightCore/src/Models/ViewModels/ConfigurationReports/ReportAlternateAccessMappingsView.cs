/*
 * Turns one alternate-access-mapping record into a four-column report row. It has the same columns
 * and captions as the external-resource view but is built from its own source type. A null record
 * leaves every column null, and copying exceptions are swallowed.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportAlternateAccessMappingsView
    {
        public ReportAlternateAccessMappingsView(DataModels.ConfigurationReports.ReportAlternateAccessMappings alternateAccess)
        {
            try
            {
                if (alternateAccess != null)
                {
                    this.Web_Application = alternateAccess.Web_Application;
                    this.Internal_URL = alternateAccess.Internal_URL;
                    this.URL_Zone = alternateAccess.URL_Zone;
                    this.Public_URL_Zone = alternateAccess.Public_URL_Zone;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Internal URL")]
        public string Internal_URL { get; set; }

        [DisplayName("URL Zone")]
        public string URL_Zone { get; set; }

        [DisplayName("Public URL for Zone")]
        public string Public_URL_Zone { get; set; }
    }
}
