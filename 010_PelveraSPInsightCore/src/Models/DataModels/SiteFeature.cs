/*
 * Describes one feature on a Web: its identity as a Guid, plus activation, scope and status
 * details held as text, linked to the owning Web through a navigation property.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class SiteFeature
    {
        /// <summary>
        /// The integer uniqueId is the key, so the same feature Guid in Id can repeat across rows,
        /// such as once per Web.
        /// </summary>
        [Key]
        public int uniqueId { get; set; }

        public string ActivateOnDefault { get; set; }
        public string AlwaysForceInstall { get; set; }
        public string ActivationDependencyFeature { get; set; }
        public string AutoActivateInCentralAdmin { get; set; }
        public string CompatibilityLevel { get; set; }
        public string DefaultResourceFile { get; set; }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public string FolderName { get; set; }
        public string Hidden { get; set; }
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string Scope { get; set; }
        public string Status { get; set; }
        public string Version { get; set; }

        public virtual Web Web { get; set; }
    }




}
