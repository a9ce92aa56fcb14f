/*
 * Source-side site feature record keyed by uniqueId. It holds the site's ids and URLs plus the
 * feature's id, unique id and name.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceSiteFeature
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SiteFeatureId { get; set; }
        public int SiteFeatureUniqueId { get; set; }
        public string SiteFeatureName { get; set; }
        /// <summary>
        /// One-to-many link to CompareTargetSiteFeature rows for the same comparison.
        /// </summary>
        public virtual List<CompareTargetSiteFeature> TargetedSiteFeatures { get; set; }
    }
}
