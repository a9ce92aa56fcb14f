/*
 * Turns one alternate-access-mapping record of the external-resource kind into a four-column
 * report row. Fields are copied directly. A null record leaves all columns null. Any exception
 * during copying is caught and ignored.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportAlternateAccessMappingsExternalResourceView
    {
        public ReportAlternateAccessMappingsExternalResourceView(DataModels.ConfigurationReports.ReportAlternateAccessMappingsExternalResource alternateExternal)
        {
            try
            {
                if (alternateExternal != null)
                {
                    // Its source type is ReportAlternateAccessMappingsExternalResource, not
                    // ReportAlternateAccessMappings, even though the column set is the same as the
                    // other mapping view.
                    this.Web_Application = alternateExternal.Web_Application;
                    this.Internal_URL = alternateExternal.Internal_URL;
                    this.URL_Zone = alternateExternal.URL_Zone;
                    this.Public_URL_Zone = alternateExternal.Public_URL_Zone;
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
