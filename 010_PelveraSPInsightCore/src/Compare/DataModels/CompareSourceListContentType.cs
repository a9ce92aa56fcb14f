/*
 * Source-side list content type record keyed by uniqueId. jobId ties it to one comparison run, and
 * it stores the parent list's identity and URL plus the content type's id, unique id and name.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceListContentType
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
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// One-to-many link to the CompareTargetListContentType rows whose SourceListContentType
        /// navigation refers back to this row.
        /// </summary>
        public virtual List<CompareTargetListContentType> TargetedListContentTypes { get; set; }
    }
}
