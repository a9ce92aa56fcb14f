/*
 * Entity row for one permission level on the target side of a comparison, with its site's ids and
 * URLs, the level's ids and name, Flag and Difference text, and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetPermissionLevel
    {
        /// <summary>
        /// Declared as key explicitly because uniqueId matches neither Id nor ClassNameId.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string PermissionLevelId { get; set; }
        public int PermissionLevelUniqueId { get; set; }
        public string PermissionLevelName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual, allowing Entity Framework to lazy-load the paired source permission level.
        /// </summary>
        public virtual CompareSourcePermissionLevel SourcePermissionLevel { get; set; }
    }
}
