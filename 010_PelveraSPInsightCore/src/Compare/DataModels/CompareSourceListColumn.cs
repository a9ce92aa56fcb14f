/*
 * Source-side list column record keyed by uniqueId. It carries the parent list's ids, name and URL
 * alongside the column's own id, unique id and name.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceListColumn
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
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// Declared virtual so Entity Framework can load the matching CompareTargetListColumn rows
        /// lazily; each of those rows points back here through SourceListColumn.
        /// </summary>
        public virtual List<CompareTargetListColumn> TargetedListColumns { get; set; }
    }
}
