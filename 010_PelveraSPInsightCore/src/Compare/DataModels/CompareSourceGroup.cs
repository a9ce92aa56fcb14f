/*
 * Source-side site group record for a comparison, keyed by uniqueId and tagged with jobId.
 * TargetedSiteGroups holds the CompareTargetGroup rows whose SourceSiteGroup points back here, so
 * Entity Framework treats the two as a one-to-many relation.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceGroup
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
        public virtual List<CompareTargetGroup> TargetedSiteGroups{ get; set;}
    }
}
