/*
 * Source-side site page record keyed by uniqueId. It stores the site's ids and URLs and the page's
 * id and unique id.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceSitePage
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SitePageId { get; set; }
        public int SitePageUniqueId { get; set; }
        /// <summary>
        /// Pages are labelled by a title, where sibling records use a name column.
        /// </summary>
        public string SitePageTitle { get; set; }
        public virtual List<CompareTargetSitePage> TargetedSitePages { get; set; }
    }
}
