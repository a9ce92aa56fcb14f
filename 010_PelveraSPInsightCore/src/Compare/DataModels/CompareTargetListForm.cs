/*
 * Target-side list form record keyed by uniqueId. It identifies the form by ListFormUrl, as the
 * source record does, and adds Flag and Difference.
 */
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetListForm
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string ListFormId { get; set; }
        public int ListFormUniqueId { get; set; }
        public string ListFormUrl { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// Virtual reference to the source form; it is the many side of
        /// CompareSourceListForm.TargetedListForms.
        /// </summary>
        public virtual CompareSourceListForm SourceListForm { get; set; }
    }
}
