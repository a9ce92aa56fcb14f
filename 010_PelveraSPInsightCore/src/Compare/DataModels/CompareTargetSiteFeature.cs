/*
 * Entity row for one site feature on the target side of a comparison, with its site's ids and
 * URLs, the feature's ids and name, Flag and Difference text, and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetSiteFeature
    {
        /// <summary>
        /// Needed because uniqueId matches neither Id nor ClassNameId.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SiteFeatureId { get; set; }
        public int SiteFeatureUniqueId { get; set; }
        public string SiteFeatureName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual so the linked source feature can be lazy-loaded.
        /// </summary>
        public virtual CompareSourceSiteFeature SourceSiteFeature { get; set; }
    }
}
