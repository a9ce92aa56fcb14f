/*
 * Flattens one ReportSiteSettings record into eleven labelled properties for display as a report
 * row. Every property is a string, so null input leaves the whole row null and no numeric default
 * is involved. Copying runs in declaration order and stops silently at the first exception. For
 * example, a failure on Theme leaves Theme and everything after it null, while Web_URL through
 * Time_Zone stay filled.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportSiteSettingsView
    {
        public ReportSiteSettingsView(ReportSiteSettings siteSettings)
        {
            try
            {
                if (siteSettings != null)
                {
                    this.Web_URL = siteSettings.Web_URL;
                    this.Web_Title = siteSettings.Web_Title;
                    this.Description = siteSettings.Description;
                    this.Time_Zone = siteSettings.Time_Zone;
                    this.Theme = siteSettings.Theme;
                    this.Template = siteSettings.Template;
                    // The enabled flags are strings copied without conversion, so their text is
                    // exactly what the record holds.
                    this.Quick_Launch_Enabled = siteSettings.Quick_Launch_Enabled;
                    this.Tree_View_Enabled = siteSettings.Tree_View_Enabled;
                    this.RSS_Enabled = siteSettings.RSS_Enabled;
                    this.Master_Page_Reference_Enabled = siteSettings.Master_Page_Reference_Enabled;
                    // Master_Page_URL is copied whatever Master_Page_Reference_Enabled says; the
                    // two are not cross-checked here.
                    this.Master_Page_URL = siteSettings.Master_Page_URL;
                }
            }
            catch (Exception ex) { }
        }

        [DisplayName("Web URL")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        [DisplayName("Time Zone")]
        public string Time_Zone { get; set; }

        [DisplayName("Theme")]
        public string Theme { get; set; }

        [DisplayName("Template")]
        public string Template { get; set; }

        [DisplayName("Quick Launch Enabled")]
        public string Quick_Launch_Enabled { get; set; }

        [DisplayName("Tree View Enabled")]
        public string Tree_View_Enabled { get; set; }

        [DisplayName("RSS Enabled")]
        public string RSS_Enabled { get; set; }

        [DisplayName("Master Page Reference Enabled")]
        public string Master_Page_Reference_Enabled { get; set; }

        [DisplayName("Master Page URL")]
        public string Master_Page_URL { get; set; }
    }
}
