/*
 * Copies the SEO fields of one ReportSEOProperties record into a flat object whose properties
 * carry display labels, one instance per report row. A null record yields an instance with every
 * property null. Any exception raised while copying is discarded, so properties not yet reached
 * keep their defaults.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportSEOPropertiesView
    {
        public ReportSEOPropertiesView(ReportSEOProperties result)
        {
            try
            {
                // Null input is accepted rather than rejected, and all six properties are left
                // null.
                if (result != null)
                {
                    this.PageUrl = result.PageUrl;
                    this.PageTitle = result.PageTitle;
                    this.BrowserTitle = result.BrowserTitle;
                    this.MetaDescription = result.MetaDescription;
                    this.Keywords = result.Keywords;
                    this.ExcludeFromSearchEngines = result.ExcludeFromSearchEngines;
                }
            }
            catch (Exception ex) { }
        }

        [DisplayName("Page Url")]
        public string PageUrl { get; set; }

        [DisplayName("Page Title")]
        public string PageTitle { get; set; }

        [DisplayName("Browser Title")]
        public string BrowserTitle { get; set; }

        [DisplayName("Meta Description")]
        public string MetaDescription { get; set; }

        [DisplayName("Keywords")]
        public string Keywords { get; set; }

        /// <summary>
        /// Kept as a string rather than a bool, so it holds whatever text the record supplies.
        /// </summary>
        [DisplayName("Exclude From Search Engines")]
        public string ExcludeFromSearchEngines { get; set; }
    }
}
