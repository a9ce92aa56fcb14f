/*
 * Source-side site collection record keyed by uniqueId. It holds the collection's ids and URLs,
 * and despite its singular name TargetedSiteCollection is a list of CompareTargetSiteCollection
 * rows.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceSiteCollection
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteCollectionUniqueId { get; set; }
        public string SiteCollectionId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public virtual List<CompareTargetSiteCollection> TargetedSiteCollection { get; set; }
    }
}
