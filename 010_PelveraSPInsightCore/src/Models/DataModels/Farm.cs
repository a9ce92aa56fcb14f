using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// One row per scanned farm per scan job.
    /// </summary>
    public partial class Farm
    {
        [Key]
        public int uniqueId { get; set; }
        public bool CanRenameOnRestore { get; set; }
        public bool CanUpgrade { get; set; }
        public string DaysBeforePasswordExpirationToSendEmail { get; set; }
        public string DiskSizeRequired { get; set; }
        public string DisplayName { get; set; }
        public Guid Id { get; set; }
        public bool IsBackwardsCompatible { get; set; }
        public int JobId { get; set; }
        public string Name { get; set; }
        public string PersistedFileChunkSize { get; set; }
        public string Status { get; set; }
        public string TypeName { get; set; }
        public string Version { get; set; }

        /// <summary>
        /// The SharePoint release that a build version belongs to, told by its major number.
        /// </summary>
        public string GetCompatibility()
        {
            return GetCompatibility(Version);
        }

        internal static string GetCompatibility(string version)
        {
            if (string.IsNullOrEmpty(version))
            {
                return string.Empty;
            }
            if (version.StartsWith("16"))
            {
                return "SharePoint 2016";
            }
            if (version.StartsWith("15"))
            {
                return "SharePoint 2013";
            }
            if (version.StartsWith("14"))
            {
                return "SharePoint 2010";
            }
            return "SharePoint 2007";
        }

        public virtual List<FarmSolution> FarmSolutions { get; set; }
        public virtual List<FeatureDefinition> FeatureDefinitions { get; set; }
        public virtual List<Server> Servers { get; set; }
        public virtual List<Service> Services { get; set; }
    }
}
