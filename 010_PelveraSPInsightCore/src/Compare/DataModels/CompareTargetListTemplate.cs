/*
 * Entity row for one list template on the target side of a comparison, with its site's ids and
 * URLs, the template's ids and name, Flag and Difference text, and a link to a source record.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetListTemplate
    {
        /// <summary>
        /// Marked explicitly because the name uniqueId fits neither Entity Framework key-naming
        /// convention (Id or ClassNameId).
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string ListTemplateId { get; set; }
        public int ListTemplateUniqueId { get; set; }
        public string ListTemplateName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual so Entity Framework can lazy-load the linked source record through a proxy.
        /// </summary>
        public virtual CompareSourceListTemplate SourceListTemplate { get; set; }
    }
}
