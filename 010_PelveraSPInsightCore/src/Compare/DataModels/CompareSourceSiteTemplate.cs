/*
 * Source-side site template record keyed by uniqueId. It stores the site's ids and URLs and the
 * template's id, unique id and name, and it links to CompareTargetSiteTemplate rows.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceSiteTemplate
    {
        /// <summary>
        /// Only uniqueId is declared a key; SiteUniqueId and SiteTemplateUniqueId are plain
        /// columns.
        /// </summary>
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SiteTemplateId { get; set; }
        public int SiteTemplateUniqueId { get; set; }
        public string SiteTemplateName { get; set; }
        public virtual List<CompareTargetSiteTemplate> TargetedSiteTemplates { get; set; }
    }
}
