/*
 * Source-side site permission record keyed by uniqueId and tagged with jobId. It holds the site's
 * ids and URLs and the permission's id, unique id and name.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceSitePermission
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SitePermissionId { get; set; }
        public int SitePermissionUniqueId { get; set; }
        public string SitePermissionName { get; set; }
        /// <summary>
        /// Virtual collection of target permissions that Entity Framework can lazy-load.
        /// </summary>
        public virtual List<CompareTargetSitePermission> TargetedSitePermissions { get; set; }
    }
}
