/*
 * Describes one server in a farm and turns its raw upgrade flags and version into readable status
 * text. Compatibility comes from the owning Farm, so that navigation property must be set or
 * loaded before GetCompatibility is called.
 */
namespace Pelvera.SPInsight.Core.Models.DataModels
{
    #region Namespaces

    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;

    #endregion

    public class Server
    {
        #region Properties
        /// <summary>
        /// The int uniqueId is the Key, while the Guid Id below has no key attribute here.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public string Address { get; set; }
        public bool CanUpgrade { get; set; }
        public int CacheHostApproachingThrottlingThresholdPercentage { get; set; }
        public string DisplayName { get; set; }
        public Guid Id { get; set; }
        public bool IsBackwardsCompatible { get; set; }
        public string Name { get; set; }
        public bool NeedsUpgrade { get; set; }
        public string Role { get; set; }
        public string Status { get; set; }
        public string TypeName { get; set; }
        public string Version { get; set; }

        public virtual Farm Farm { get; set; }
        #endregion

        #region Methods

        /// <summary>
        /// Passes this server's Version to Farm.GetCompatibility, so a null Farm throws
        /// NullReferenceException.
        /// </summary>
        internal string GetCompatibility()
        {
            return Farm.GetCompatibility(Version);
        }

        /// <summary>
        /// NeedsUpgrade is checked first, so CanUpgrade matters only when an upgrade is needed. For
        /// example, NeedsUpgrade false with CanUpgrade false still gives "Up to date".
        /// </summary>
        internal string ReturnCanUpgradeStatus()
        {
            string executeStatus = "";

            if (this.NeedsUpgrade)
            {
                if (this.CanUpgrade)
                {
                    executeStatus = "Upgrade required";
                }
                else
                {
                    executeStatus = "Upgrade not supported by SharePoint";
                }
            }
            else
            {
                executeStatus = "Up to date";
            }

            return executeStatus;
        }

        /// <summary>
        /// Maps the single flag to one of two fixed messages.
        /// </summary>
        internal string ReturnIsBackwardsCompatibleStatus()
        {
            string executeStatus = "";

            if (this.IsBackwardsCompatible)
            {
                executeStatus = "Backward compatible supported";
            }
            else
            {
                executeStatus = "Backward compatible not supported";
            }

            return executeStatus;
        }
        #endregion
    }
}
