/*
 * Source-side site record keyed by uniqueId and tagged with jobId. It stores the site's ids and
 * both URL forms, and TargetedSites links it one-to-many to the target-side sites.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceSite
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public virtual List<CompareTargetSite> TargetedSites{ get; set;}
    }
}
