/*
 * Entity row for one site permission on the target side of a comparison, with its site's ids and
 * URLs, the permission's ids and name, Flag and Difference text, and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetSitePermission
    {
        /// <summary>
        /// Attribute required because uniqueId matches neither Entity Framework key convention.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SitePermissionId { get; set; }
        public int SitePermissionUniqueId { get; set; }
        public string SitePermissionName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual so the paired source permission can be lazy-loaded.
        /// </summary>
        public virtual CompareSourceSitePermission SourceSitePermission { get; set; }
    }
}
