/*
 * Source-side list view record keyed by uniqueId. It carries the parent list's identity and the
 * view's id and unique id, and it links to its target-side views.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceListView
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string ListViewId { get; set; }
        public int ListViewUniqueId { get; set; }
        /// <summary>
        /// The view is identified by its URL rather than by a name column.
        /// </summary>
        public string ListViewUrl { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        public virtual List<CompareTargetListView> TargetedListViews { get; set; }
    }
}
