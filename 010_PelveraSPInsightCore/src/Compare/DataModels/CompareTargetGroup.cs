/*
 * Target-side site group record keyed by uniqueId. It mirrors the CompareSourceGroup columns and
 * adds Flag and Difference strings.
 */
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetGroup
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SiteGroupId { get; set; }
        public int SiteGroupUniqueId { get; set; }
        public string SiteGroupName { get; set; }
        /// <summary>
        /// Flag and Difference are plain strings with no constraint declared here.
        /// </summary>
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// No foreign key property is declared, so Entity Framework by convention maps this
        /// reference to a column of its own.
        /// </summary>
        public virtual CompareSourceGroup SourceSiteGroup { get; set; }
    }
}
