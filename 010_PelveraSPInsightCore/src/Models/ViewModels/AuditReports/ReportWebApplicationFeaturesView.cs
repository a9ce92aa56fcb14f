/*
 * Defines two report rows built from the same web-application feature record.
 * ReportWebApplicationFeaturesView has eight string columns. ReportWebApplicationFeaturesView2007
 * has six, dropping scope and version. Each constructor assigns fields one at a time inside a try
 * block. A null record leaves all columns null. An exception stops copying at that point without
 * surfacing, so later columns stay null. Column captions come from the DisplayName attributes.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportWebApplicationFeaturesView
    {
        public ReportWebApplicationFeaturesView(DataModels.AuditReports.ReportWebApplicationFeatures WebApplicationFeature)
        {
            try
            {
                if (WebApplicationFeature != null)
                {
                    this.web_Application = WebApplicationFeature.web_Application;
                    this.feature_Name = WebApplicationFeature.feature_Name;
                    this.feature_Folder_Name = WebApplicationFeature.feature_Folder_Name;
                    this.description = WebApplicationFeature.description;
                    this.action_Dependency_Feature = WebApplicationFeature.action_Dependency_Feature;
                    this.hidden = WebApplicationFeature.hidden;
                    this.version = WebApplicationFeature.version;
                    // Scope is assigned after version even though it is declared before it, so the
                    // order of these lines decides which columns survive a mid-copy failure.
                    this.scope = WebApplicationFeature.scope;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web Application")]
        public string web_Application { get; set; }

        [DisplayName("Feature_Name")]
        public string feature_Name { get; set; }

        [DisplayName("Feature Folder Name")]
        public string feature_Folder_Name { get; set; }

        [DisplayName("Description")]
        public string description { get; set; }

        [DisplayName("Scope")]
        public string scope { get; set; }

        [DisplayName("Version")]
        public string version { get; set; }

        [DisplayName("Action Dependency Feature")]
        public string action_Dependency_Feature { get; set; }

        [DisplayName("Hidden")]
        public string hidden { get; set; }
    }

    /// <summary>
    /// Takes the same source type as the full view but reads only six of its members. The source's
    /// version and scope values are ignored here.
    /// </summary>
    public class ReportWebApplicationFeaturesView2007
    {
        public ReportWebApplicationFeaturesView2007(DataModels.AuditReports.ReportWebApplicationFeatures WebApplicationFeature)
        {
            try
            {
                if (WebApplicationFeature != null)
                {
                    this.web_Application = WebApplicationFeature.web_Application;
                    this.feature_Name = WebApplicationFeature.feature_Name;
                    this.feature_Folder_Name = WebApplicationFeature.feature_Folder_Name;
                    this.description = WebApplicationFeature.description;
                    this.action_Dependency_Feature = WebApplicationFeature.action_Dependency_Feature;
                    this.hidden = WebApplicationFeature.hidden;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web Application")]
        public string web_Application { get; set; }

        [DisplayName("Feature_Name")]
        public string feature_Name { get; set; }

        [DisplayName("Feature Folder Name")]
        public string feature_Folder_Name { get; set; }

        [DisplayName("Description")]
        public string description { get; set; }

        [DisplayName("Action Dependency Feature")]
        public string action_Dependency_Feature { get; set; }

        [DisplayName("Hidden")]
        public string hidden { get; set; }
    }
}
