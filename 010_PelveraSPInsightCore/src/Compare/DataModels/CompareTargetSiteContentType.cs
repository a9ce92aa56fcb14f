/*
 * Entity row for one site content type on the target side of a comparison, with its site's ids and
 * URLs, the content type's ids and name, Flag and Difference text, and a link to a source record.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public partial class CompareTargetSiteContentType
    {
        /// <summary>
        /// Marked explicitly since uniqueId fits no Entity Framework key convention.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SiteContentTypeId { get; set; }
        public int SiteContentTypeUniqueId { get; set; }
        public string SiteContentTypeName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual, allowing lazy loading of the paired source content type.
        /// </summary>
        public virtual CompareSourceSiteContentType SourceSiteContentType { get; set; }
    }
}
