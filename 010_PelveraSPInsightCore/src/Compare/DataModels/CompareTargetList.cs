/*
 * Target-side list record keyed by uniqueId. It mirrors CompareSourceList and adds Flag and
 * Difference strings, and SourceList links back to the one source list it belongs to.
 */
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetList
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string Title { get; set; }
        public string Url { get; set; }
        /// <summary>
        /// These two strings hold the comparison outcome for this row.
        /// </summary>
        public string Flag { get; set; }
        public string Difference { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        public virtual CompareSourceList SourceList { get; set; }
    }
}
