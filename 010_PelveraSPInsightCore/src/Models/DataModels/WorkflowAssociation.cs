/*
 * Describes how one workflow is attached to a list, keyed by uniqueId and linked to its owning
 * list through the List property. Every setting is stored as a string, including the start
 * options, cleanup days and the creation and modification times. Id is a string here rather than a
 * Guid.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class WorkflowAssociation
    {
        [Key]
        public int uniqueId { get; set; }
        public string AllowAsyncManualStart { get; set; }
        public string AllowManual { get; set; }
        public string AssociationData { get; set; }
        public string Author { get; set; }
        public string AutoCleanupDays { get; set; }
        public string AutoStartOnItemChange { get; set; }
        public string AutoStartOnItemCreate { get; set; }
        public string BaseId { get; set; }
        public string BaseTemplate { get; set; }
        public string CompressInstanceData { get; set; }
        public string ContentTypePushDown { get; set; }
        public string Created { get; set; }
        public string Enabled { get; set; }
        public string GloballyEnabled { get; set; }
        public string Id { get; set; }
        public string InstantiationUrl { get; set; }
        public string InternalName { get; set; }
        public string IsDeclarative { get; set; }
        public string IsAssociationReadOnly { get; set; }
        public string MarkedForDelete { get; set; }
        public string ModificationUrl { get; set; }
        public string Modified { get; set; }
        public string Name { get; set; }
        public string PermissionsRequiredForStartWorkflow { get; set; }
       
        public string SiteOverQuota { get; set; }
        public string SiteWriteLocked { get; set; }
        public string StatusUrl { get; set; }
        public string TaskListTitle { get; set; }
        /// <summary>
        /// The qualified name points at the data model type called List, keeping it visibly apart
        /// from the generic List&lt;T&gt; that the using directive above brings in.
        /// </summary>
        public virtual SPInsight.Core.Models.DataModels.List List { get; set; }
    }
}
