/*
 * Source-side list form record keyed by uniqueId. It pairs the parent list's identity with the
 * form's id and unique id, and it links to the target-side forms through TargetedListForms.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceListForm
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
        /// <summary>
        /// Like CompareSourceListView, this record identifies its item by a URL where most sibling
        /// records store a name.
        /// </summary>
        public string ListFormUrl { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        public virtual List<CompareTargetListForm> TargetedListForms { get; set; }
    }
}
