/*
 * Entity row for one site template on the target side of a comparison, with its site's ids and
 * URLs, the template's ids and name, Flag and Difference text, and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetSiteTemplate
    {
        /// <summary>
        /// Marked explicitly since uniqueId fits neither Id nor ClassNameId.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SiteTemplateId { get; set; }
        public int SiteTemplateUniqueId { get; set; }
        public string SiteTemplateName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual, allowing lazy loading of the linked source template.
        /// </summary>
        public virtual CompareSourceSiteTemplate SourceSiteTemplate { get; set; }
    }
}
