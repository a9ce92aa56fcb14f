/*
 * Target-side list column record keyed by uniqueId. It mirrors the source column's list and column
 * identifiers and adds Flag and Difference.
 */
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetListColumn
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string ListColumnId { get; set; }
        public int ListColumnUniqueId { get; set; }
        public string ListColumnName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// Single virtual reference back to the source column; it forms the many side of
        /// CompareSourceListColumn.TargetedListColumns.
        /// </summary>
        public virtual CompareSourceListColumn SourceListColumn { get; set; }
    }
}
