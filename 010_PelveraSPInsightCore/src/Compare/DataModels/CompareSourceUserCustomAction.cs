/*
 * Source-side user custom action record keyed by uniqueId. It is scoped to a list, carrying the
 * list's ids, name and URL plus the parent web URL and an image URL.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceUserCustomAction
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string UserCustomActionId { get; set; }
        public int UserCustomActionUniqueId { get; set; }
        public string UserCustomActionName { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// One-to-many link to the CompareTargetUserCustomAction rows for this action.
        /// </summary>
        public virtual List<CompareTargetUserCustomAction> TargetedUserCustomActions { get; set; }
    }
}
