/*
 * One feature on a web, holding the web's URL and title, the feature name, folder, description,
 * dependency, version, a hidden flag kept as text, and jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportSiteFeatures
    {
        [Key]
        public int Id { get; set; }
        public string web_Url { get; set; }
        public string web_Title { get; set; }
        public string feature_Name { get; set; }
        public string feature_Folder_Name { get; set; }
        public string description { get; set; }
        public string action_Dependency_Feature { get; set; }
        public string hidden { get; set; }
        public string version { get; set; }
        public int jobId { get; set; }
    }
}
