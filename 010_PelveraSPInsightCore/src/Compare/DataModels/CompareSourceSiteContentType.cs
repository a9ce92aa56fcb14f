/*
 * Source-side site content type record keyed by uniqueId. It stores the site's ids and URLs and
 * the content type's id, unique id and name.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceSiteContentType
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SiteContentTypeId { get; set; }
        public int SiteContentTypeUniqueId { get; set; }
        public string SiteContentTypeName { get; set; }
        /// <summary>
        /// This navigation is named TargetSiteContentTypes, without the "ed" used by sibling
        /// records.
        /// </summary>
        public virtual List<CompareTargetSiteContentType> TargetSiteContentTypes { get; set; }
    }
}
