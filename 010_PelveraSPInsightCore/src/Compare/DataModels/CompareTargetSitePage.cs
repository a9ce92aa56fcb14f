/*
 * Entity row for one site page on the target side of a comparison, with its site's ids and URLs,
 * the page's ids and title, Flag and Difference text, and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetSitePage
    {
        /// <summary>
        /// Explicit key, as uniqueId fits no key naming convention.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SitePageId { get; set; }
        public int SitePageUniqueId { get; set; }
        public string SitePageTitle { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual, letting Entity Framework lazy-load the source page.
        /// </summary>
        public virtual CompareSourceSitePage SourceSitePage { get; set; }
    }
}
