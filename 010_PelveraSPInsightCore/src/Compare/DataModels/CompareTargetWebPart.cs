/*
 * Entity row for one web part on the target side of a comparison, with its site's ids and URLs,
 * the web part's ids and name, Flag and Difference text, parent web and image URLs, and a source
 * link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetWebPart
    {
        /// <summary>
        /// Marked explicitly since uniqueId fits no Entity Framework key naming convention.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string WebPartId { get; set; }
        public int WebPartUniqueId { get; set; }
        public string WebPartName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// Virtual, allowing the linked source web part to be lazy-loaded.
        /// </summary>
        public virtual CompareSourceWebPart SourceWebPart { get; set; }
    }
}
