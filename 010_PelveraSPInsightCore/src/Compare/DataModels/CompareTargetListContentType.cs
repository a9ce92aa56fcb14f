/*
 * Target-side list content type record keyed by uniqueId. It repeats the source's list and content
 * type identifiers and adds Flag and Difference strings.
 */
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetListContentType
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string ListContentTypeId { get; set; }
        public int ListContentTypeUniqueId { get; set; }
        public string ListContentTypeName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// Virtual reference to the source content type; Entity Framework pairs it with
        /// CompareSourceListContentType.TargetedListContentTypes.
        /// </summary>
        public virtual CompareSourceListContentType SourceListContentType { get; set; }
    }
}
