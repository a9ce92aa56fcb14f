/*
 * Source-side list permission record keyed by uniqueId. It stores the parent list's ids, name and
 * URL together with the permission's id, unique id and name.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceListPermission
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string ListPermissionId { get; set; }
        public int ListPermissionUniqueId { get; set; }
        public string ListPermissionName { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// One-to-many link to the CompareTargetListPermission rows whose SourceListPermission
        /// reference points at this row.
        /// </summary>
        public virtual List<CompareTargetListPermission> TargetedListPermissions { get; set; }
    }
}
