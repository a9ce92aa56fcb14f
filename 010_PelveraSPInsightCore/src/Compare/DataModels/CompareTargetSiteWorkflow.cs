/*
 * Entity row for one site workflow on the target side of a comparison, with its site's ids and
 * URLs, the workflow's ids and name, Flag and Difference text, and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetSiteWorkflow
    {
        /// <summary>
        /// Needed because uniqueId matches no Entity Framework key convention.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string SiteWorkflowId { get; set; }
        public int SiteWorkflowUniqueId { get; set; }
        public string SiteWorkflowName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual so the paired source workflow can be lazy-loaded.
        /// </summary>
        public virtual CompareSourceSiteWorkflow SourceSiteWorkflow { get; set; }
    }
}
