/*
 * Turns one site-level feature record into an eight-column report row, with captions from
 * DisplayName attributes. The constructor copies each field directly. A null record leaves all
 * columns null. An exception during copying is swallowed, keeping whatever was set before it.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportSiteFeaturesView
    {
        public ReportSiteFeaturesView(DataModels.AuditReports.ReportSiteFeatures SiteFeature)
        {
            try
            {
                if (SiteFeature != null)
                {
                    this.web_Url = SiteFeature.web_Url;
                    this.web_Title = SiteFeature.web_Title;
                    this.feature_Name = SiteFeature.feature_Name;
                    this.feature_Folder_Name = SiteFeature.feature_Folder_Name;
                    this.description = SiteFeature.description;
                    this.action_Dependency_Feature = SiteFeature.action_Dependency_Feature;
                    this.hidden = SiteFeature.hidden;
                    // Version is copied last. A failure while reading any earlier source field
                    // leaves it null along with every column after the failing one.
                    this.version = SiteFeature.version;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web URL")]
        public string web_Url { get; set; }

        [DisplayName("Web Title")]
        public string web_Title { get; set; }

        [DisplayName("Feature Name")]
        public string feature_Name { get; set; }

        [DisplayName("Feature Folder Name")]
        public string feature_Folder_Name { get; set; }

        [DisplayName("Description")]
        public string description { get; set; }

        [DisplayName("Action Dependency Feature")]
        public string action_Dependency_Feature { get; set; }

        [DisplayName("Hidden")]
        public string hidden { get; set; }

        [DisplayName("Version")]
        public string version { get; set; }
    }
}
