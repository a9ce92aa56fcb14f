/*
 * Entity row for one site on the target side of a comparison, with its ids and URLs, Flag and
 * Difference text, and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetSite
    {
        /// <summary>
        /// Needed because uniqueId fits no key naming convention.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual so the source site can be lazy-loaded.
        /// </summary>
        public virtual CompareSourceSite SourceSite { get; set; }
    }
}
