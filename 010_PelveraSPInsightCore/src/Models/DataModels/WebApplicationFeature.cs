/*
 * Describes one feature of a web application as a row keyed by uniqueId, with its settings kept as
 * strings and its own Guid in Id. The WebApplication property links the row back to the owning
 * application's Features list.
 */
using System;
using System.Web;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class WebApplicationFeature
    {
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
        /// <summary>
        /// Virtual reference to the owning application; null until assigned.
        /// </summary>
        public virtual WebApplication WebApplication { get; set; }
    }
}
