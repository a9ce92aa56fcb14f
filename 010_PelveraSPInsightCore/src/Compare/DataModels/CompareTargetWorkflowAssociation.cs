/*
 * Entity row for one workflow association on the target side of a comparison, with its list's ids,
 * name and URL, the association's ids and name, Flag and Difference text, parent web and image
 * URLs, and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetWorkflowAssociation
    {
        /// <summary>
        /// Needed because uniqueId matches neither the Id nor the ClassNameId key convention.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string WorkflowAssociationId { get; set; }
        public int WorkflowAssociationUniqueId { get; set; }
        public string WorkflowAssociationName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// Virtual so Entity Framework can lazy-load the paired source workflow association through
        /// a proxy.
        /// </summary>
        public virtual CompareSourceWorkflowAssociation SourceWorkflowAssociation { get; set; }
    }
}
