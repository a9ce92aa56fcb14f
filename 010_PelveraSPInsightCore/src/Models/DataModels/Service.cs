/*
 * Describes one service in a farm, keyed by the int uniqueId. Unlike Server, it stores its upgrade
 * flags, compatibility flag and counts as strings, adds a Guid JobId, and has no methods of its
 * own.
 */
namespace Pelvera.SPInsight.Core.Models.DataModels
{
    #region Namespaces

    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;

    #endregion

    public class Service
    {
        #region Properties
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public string ApplicationCount { get; set; }
        public string CanUpgrade { get; set; }
        public string DisplayName { get; set; }
        public Guid Id { get; set; }
        public string InstancesCount { get; set; }
        public Guid JobId { get; set; }
        public string IsBackwardsCompatible { get; set; }
        public string Name { get; set; }
        public string NeedsUpgrade { get; set; }
        public string Required { get; set; }
        public string Status { get; set; }
        public string TypeName { get; set; }
        public string Version { get; set; }

        /// <summary>
        /// Points to the owning farm and is null until set or loaded.
        /// </summary>
        public virtual Farm Farm { get; set; }
        #endregion
    }
}
