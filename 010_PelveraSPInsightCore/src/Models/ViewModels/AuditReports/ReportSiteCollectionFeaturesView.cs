/*
 * Defines two report rows built from the same site-collection feature record.
 * ReportSiteCollectionFeaturesView exposes nine string columns.
 * ReportSiteCollectionFeaturesView2007 exposes seven, leaving out scope and version. Both
 * constructors copy fields one to one. A null record leaves every column null. Any exception
 * during copying is caught and dropped, so the object is returned with only the columns set before
 * the failure. Each column's caption comes from its DisplayName attribute.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportSiteCollectionFeaturesView
    {
        public ReportSiteCollectionFeaturesView(DataModels.AuditReports.ReportSiteCollectionFeatures SiteCollection)
        {
            try
            {
                if (SiteCollection != null)
                {
                    this.web_Application = SiteCollection.web_Application;
                    this.site_URL = SiteCollection.site_URL;
                    this.feature_Name = SiteCollection.feature_Name;
                    this.feature_Folder_Name = SiteCollection.feature_Folder_Name;
                    this.description = SiteCollection.description;
                    this.action_Dependency_Feature = SiteCollection.action_Dependency_Feature;
                    this.hidden = SiteCollection.hidden;
                    // Scope and Version are read from capitalised source members, while the other
                    // fields use lower-case names, so the casing must match the data model when
                    // adding or renaming fields.
                    this.scope = SiteCollection.Scope;
                    this.version = SiteCollection.Version;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web Application")]
        public string web_Application { get; set; }

        [DisplayName("Site URL")]
        public string site_URL { get; set; }

        [DisplayName("Feature Name")]
        public string feature_Name { get; set; }

        [DisplayName("Feature Folder Name")]
        public string feature_Folder_Name { get; set; }

        [DisplayName("Description")]
        public string description { get; set; }

        /// <summary>
        /// Filled last in the constructor, together with version. If the copy fails earlier, these
        /// two stay null even when the source has values.
        /// </summary>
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
    /// Reads the same source type as the full view but copies only seven of its fields. The
    /// source's Scope and Version are never read here, so a row built from this class has no scope
    /// or version columns.
    /// </summary>
    public class ReportSiteCollectionFeaturesView2007
    {
        public ReportSiteCollectionFeaturesView2007(DataModels.AuditReports.ReportSiteCollectionFeatures SiteCollection)
        {
            try
            {
                // Same null guard and exception handling as the full view. A null record yields an
                // object whose seven columns are all null.
                if (SiteCollection != null)
                {
                    this.web_Application = SiteCollection.web_Application;
                    this.site_URL = SiteCollection.site_URL;
                    this.feature_Name = SiteCollection.feature_Name;
                    this.feature_Folder_Name = SiteCollection.feature_Folder_Name;
                    this.description = SiteCollection.description;
                    this.action_Dependency_Feature = SiteCollection.action_Dependency_Feature;
                    this.hidden = SiteCollection.hidden;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web Application")]
        public string web_Application { get; set; }

        [DisplayName("Site URL")]
        public string site_URL { get; set; }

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
    }
}
