/*
 * Entity row for one site collection on the target side of a comparison, with its ids and URLs,
 * Flag and Difference text, and a link to the source record.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetSiteCollection
    {
        /// <summary>
        /// Explicit key, since uniqueId matches neither key convention.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteCollectionUniqueId { get; set; }
        public string SiteCollectionId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual, letting the paired source site collection lazy-load.
        /// </summary>
        public virtual CompareSourceSiteCollection SourceSiteCollection { get; set; }
    }
}
