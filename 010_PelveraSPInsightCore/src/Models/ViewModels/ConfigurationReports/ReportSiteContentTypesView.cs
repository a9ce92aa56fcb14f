/*
 * Maps one ReportSiteContentTypes record to a display row of ten properties, each labelled through
 * DisplayName. A null record produces a row of null strings and a Version of 0. An exception
 * thrown partway through the copy is discarded, leaving the remaining properties unset.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportSiteContentTypesView
    {
        public ReportSiteContentTypesView(ReportSiteContentTypes siteContent)
        {
            try
            {
                if (siteContent != null)
                {
                    this.Web_URL = siteContent.Web_URL;
                    this.Web_Title = siteContent.Web_Title;
                    this.Content_Type = siteContent.Content_Type;
                    this.Description = siteContent.Description;
                    this.Group = siteContent.Group;
                    // Document_Template and Document_Template_URL are copied independently, and
                    // nothing here checks that one is present when the other is.
                    this.Document_Template = siteContent.Document_Template;
                    this.Document_Template_URL = siteContent.Document_Template_URL;
                    this.Read_Only = siteContent.Read_Only;
                    this.Column_References = siteContent.Column_References;
                    this.Version = siteContent.Version;
                }
            }
            catch (Exception ex) { }
        }

        [DisplayName("Web URL")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Content Type")]
        public string Content_Type { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        [DisplayName("Group")]
        public string Group { get; set; }

        [DisplayName("Document Template")]
        public string Document_Template { get; set; }

        [DisplayName("Document Template URL")]
        public string Document_Template_URL { get; set; }

        [DisplayName("Read Only")]
        public string Read_Only { get; set; }

        /// <summary>
        /// Column_References is held as a single string rather than as a collection.
        /// </summary>
        [DisplayName("Column References")]
        public string Column_References { get; set; }

        /// <summary>
        /// The only int property, which is 0 when the record was null.
        /// </summary>
        [DisplayName("Version")]
        public int Version { get; set; }
    }
}
