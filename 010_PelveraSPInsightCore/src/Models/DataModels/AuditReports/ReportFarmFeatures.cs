/*
 * One farm-level feature, with its name, folder, description, dependency, version and hidden flag,
 * plus an integer jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportFarmFeatures
    {
        [Key]
        public int Id { get; set; }
        public string feature_Name { get; set; }
        public string feature_Folder_Name { get; set; }
        public string description { get; set; }
        public string action_Dependency_Feature { get; set; }
        /// <summary>
        /// Stored as text rather than a bool, so callers have to compare strings.
        /// </summary>
        public string hidden { get; set; }
        public string version { get; set; }
        public int jobId { get; set; }
    }
}
