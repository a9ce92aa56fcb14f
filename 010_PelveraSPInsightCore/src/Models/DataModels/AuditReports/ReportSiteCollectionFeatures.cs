/*
 * One site-collection feature, holding the web application, site URL, name, folder, description,
 * dependency, scope, version, a hidden flag kept as text, and jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportSiteCollectionFeatures
    {
        [Key]
        public int Id { get; set; }
        public string web_Application { get; set; }
        public string site_URL { get; set; }
        public string feature_Name { get; set; }
        public string feature_Folder_Name { get; set; }
        public string description { get; set; }
        public string action_Dependency_Feature { get; set; }
        /// <summary>
        /// Capitalized here, unlike the lower-case scope and version used in sibling feature rows.
        /// </summary>
        public string Scope { get; set; }
        public string Version { get; set; }
        public string hidden { get; set; }
        public int jobId { get; set; }
    }
}
