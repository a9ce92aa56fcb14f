/*
 * Entity row for one site column on the target side of a comparison, with its site's ids and URLs,
 * the column's ids and name, Flag and Difference text, and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetSiteColumn
    {
        /// <summary>
        /// Attribute required because uniqueId fits neither Id nor ClassNameId.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SiteColumnId { get; set; }
        public int SiteColumnUniqueId { get; set; }
        public string SiteColumnName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual so Entity Framework can lazy-load the source column.
        /// </summary>
        public virtual CompareSourceSiteColumn SourceSiteColumn { get; set; }
    }
}
