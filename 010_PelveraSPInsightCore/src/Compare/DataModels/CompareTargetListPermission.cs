/*
 * Target-side list permission record keyed by uniqueId. It mirrors the source's list and
 * permission identifiers and adds Flag and Difference strings.
 */
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetListPermission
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
        public string Flag { get; set; }
        public string Difference { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// With no foreign key property declared, Entity Framework relates this reference to
        /// CompareSourceListPermission.TargetedListPermissions by convention.
        /// </summary>
        public virtual CompareSourceListPermission SourceListPermission { get; set; }
    }
}
