using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A feature definition installed in a scanned farm.
    /// </summary>
    public partial class FeatureDefinition
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
        public string ActivateOnDefault { get; set; }
        public string AlwaysForceInstall { get; set; }
        public string AutoActivateInCentralAdmin { get; set; }
        public string CompatibilityLevel { get; set; }
        public string DefaultResourceFile { get; set; }
        public string Description { get; set; }
        public string DisplayName { get; set; }
        public string Hidden { get; set; }
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string ReceiverAssembly { get; set; }
        public string ReceiverClass { get; set; }
        public string Scope { get; set; }
        public string Status { get; set; }
        public string TypeName { get; set; }
        public string Version { get; set; }

        public virtual Farm Farm { get; set; }
    }
}
