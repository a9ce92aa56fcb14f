/*
 * Source-side list template record keyed by uniqueId. Unlike the list-level records, it is scoped
 * to a site through SiteUniqueId, SiteId and the site URLs, and it links to
 * CompareTargetListTemplate rows.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceListTemplate
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        /// <summary>
        /// ServerRelativeUrl and Url are separate columns, so a site can be matched by either form.
        /// </summary>
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string ListTemplateId { get; set; }
        public int ListTemplateUniqueId { get; set; }
        public string ListTemplateName { get; set; }
        public virtual List<CompareTargetListTemplate> TargetedListTemplates { get; set; }
    }
}
