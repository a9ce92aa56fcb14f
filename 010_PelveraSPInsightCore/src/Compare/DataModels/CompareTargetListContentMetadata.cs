/*
 * Target-side list content metadata record keyed by uniqueId. It mirrors the source record,
 * including the ContentType string, and adds Flag and Difference for the comparison result.
 */
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetListContentMetadata
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string ListContentMetadataId { get; set; }
        public int ListContentMetadataUniqueId { get; set; }
        public string ListContentMetadataName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        public string ContentType { get; set; }
        /// <summary>
        /// The referenced type is named CompareSourceListCotentMetadata; this reference is the many
        /// side of its TargetedListContentMetadatas collection.
        /// </summary>
        public virtual CompareSourceListCotentMetadata SourceListContentMetadata { get; set; }
    }
}
