/*
 * Source-side site column record keyed by uniqueId. It identifies the owning site by ids and URLs
 * and the column by its id, unique id and name.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceSiteColumn
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SiteColumnId { get; set; }
        public int SiteColumnUniqueId { get; set; }
        public string SiteColumnName { get; set; }
        /// <summary>
        /// Virtual so Entity Framework can lazy-load the related target site columns.
        /// </summary>
        public virtual List<CompareTargetSiteColumn> TargetedSiteColumns { get; set; }
    }
}
