/*
 * Source-side site workflow record keyed by uniqueId. It holds the site's ids and URLs plus the
 * workflow's id, unique id and name.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceSiteWorkflow
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SiteWorkflowId { get; set; }
        public int SiteWorkflowUniqueId { get; set; }
        public string SiteWorkflowName { get; set; }
        /// <summary>
        /// One-to-many navigation that Entity Framework can lazy-load because it is declared
        /// virtual.
        /// </summary>
        public virtual List<CompareTargetSiteWorkflow> TargetedSiteWorkflows { get; set; }
    }
}
