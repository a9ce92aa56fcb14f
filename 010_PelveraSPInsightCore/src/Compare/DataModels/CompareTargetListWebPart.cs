/*
 * Entity row for one list web part on the target side of a comparison, with its list's ids, name
 * and URL, the web part's ids and name, Flag and Difference text, and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetListWebPart
    {
        /// <summary>
        /// The attribute is required because uniqueId fits no Entity Framework key naming
        /// convention.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string ListWebPartId { get; set; }
        public int ListWebPartUniqueId { get; set; }
        public string ListWebPartName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual so the linked source web part can be lazy-loaded.
        /// </summary>
        public virtual CompareSourceListWebPart SourceListWebPart { get; set; }
    }
}
