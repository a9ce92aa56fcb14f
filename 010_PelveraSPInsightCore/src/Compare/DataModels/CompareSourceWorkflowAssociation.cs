/*
 * Source-side workflow association record keyed by uniqueId. It is scoped to a list by the list's
 * ids, name and URL, and it stores the association's id, unique id and name.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceWorkflowAssociation
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string WorkflowAssociationId { get; set; }
        public int WorkflowAssociationUniqueId { get; set; }
        public string WorkflowAssociationName { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// Virtual collection of CompareTargetWorkflowAssociation rows matched to this association.
        /// </summary>
        public virtual List<CompareTargetWorkflowAssociation> TargetedWorkflowAssociations { get; set; }
    }
}
