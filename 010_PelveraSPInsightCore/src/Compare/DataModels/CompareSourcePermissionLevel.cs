/*
 * Source-side permission level record for a site, keyed by uniqueId and tagged with jobId. It
 * holds the site's ids and URLs and the level's id, unique id and name, and it links to
 * CompareTargetPermissionLevel rows through TargetedPermissionLevels.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourcePermissionLevel
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string PermissionLevelId { get; set; }
        public int PermissionLevelUniqueId { get; set; }
        public string PermissionLevelName { get; set; }
        public virtual List<CompareTargetPermissionLevel> TargetedPermissionLevels { get; set; }
    }
}
