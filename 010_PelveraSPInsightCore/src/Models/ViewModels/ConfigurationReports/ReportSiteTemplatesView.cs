/*
 * Copies one ReportSiteTemplates record into a seven-property view row labelled for display. With
 * null input the strings stay null and Template_ID stays 0. An exception while copying is
 * discarded and leaves later properties unset.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportSiteTemplatesView
    {
        public ReportSiteTemplatesView(ReportSiteTemplates siteTemplate)
        {
            try
            {
                if (siteTemplate != null)
                {
                    this.Web_URL = siteTemplate.Web_URL;
                    this.Web_Title = siteTemplate.Web_Title;
                    this.Category = siteTemplate.Category;
                    this.Template_Title = siteTemplate.Template_Title;
                    this.Description = siteTemplate.Description;
                    this.Template_Name = siteTemplate.Template_Name;
                    this.Template_ID = siteTemplate.Template_ID;
                }
            }
            catch (Exception ex) { }
        }

        [DisplayName("Web URL")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Category")]
        public string Category { get; set; }

        [DisplayName("Template Title")]
        public string Template_Title { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        [DisplayName("Template Name")]
        public string Template_Name { get; set; }

        /// <summary>
        /// Labelled just "ID", so a grid shows the template identifier under that header. As an int
        /// it is 0 when the record was null.
        /// </summary>
        [DisplayName("ID")]
        public int Template_ID { get; set; }
    }
}
