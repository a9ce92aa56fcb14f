/*
 * Models one site feature row of a compare job and defines when two rows are considered the same.
 * CompareSiteFeatureViewModel holds site and feature identities, the job id and the Flag and
 * Difference strings, and exposes "Url", "Server Relative Url" and "Name" as display names.
 * CompareSiteFeatureComparer serves collections and LINQ operators that take an IEqualityComparer.
 * Equals tests nine fields, and GetHashCode draws on three of them.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare SiteFeature ViewModel
    /// </summary>
    public class CompareSiteFeatureViewModel
    {
        /// <summary>
        /// Site url
        /// </summary>
        [DisplayName("Url")]
        public string Url { get; set; }

        /// <summary>
        /// Server Relative Url
        /// </summary>
        [DisplayName("Server Relative Url")]
        public string ServerRelativeUrl { get; set; }

        /// <summary>
        /// Site Id
        /// </summary>
        public string SiteId { get; set; }

        /// <summary>
        /// Site UniqueId
        /// </summary>
        public int SiteUniqueId { get; set; }

        /// <summary>
        /// Compare job Id
        /// </summary>
        public int JobId { get; set; }

        /// <summary>
        /// SiteFeature Id
        /// </summary>
        public string SiteFeatureId { get; set; }

        /// <summary>
        /// SiteFeature UniqueId
        /// </summary>
        public int SiteFeatureUniqueId { get; set; }

        /// <summary>
        /// SiteFeature Name
        /// </summary>
        [DisplayName("Name")]
        public string SiteFeatureName { get; set; }

        /// <summary>
        /// Flag
        /// </summary>
        public string Flag { get; set; }

        /// <summary>
        /// Difference
        /// </summary>
        public string Difference { get; set; }

        /// <summary>
        /// Is Source ?
        /// </summary>
        public bool IsSource { get; set; }
    }

    /// <summary>
    /// Decides feature-row equality by value. Because Url and IsSource are skipped, matching a
    /// source row against a target row works on the remaining fields only.
    /// </summary>
    public class CompareSiteFeatureComparer : IEqualityComparer<CompareSiteFeatureViewModel>
    {
        #region IEqualityComparer<CompareSiteFeatureViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareSiteFeatureViewModel x, CompareSiteFeatureViewModel y)
        {

            // The same object, or two null references, is equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // When only one argument is null, the result is false and no member is touched.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // Every listed field must match exactly; string comparison is ordinal and
            // case-sensitive, and null only equals null.
            return x.SiteUniqueId == y.SiteUniqueId && x.SiteFeatureUniqueId == y.SiteFeatureUniqueId && x.SiteFeatureId == y.SiteFeatureId && x.SiteFeatureName == y.SiteFeatureName  && x.ServerRelativeUrl == y.ServerRelativeUrl && x.SiteId == y.SiteId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(CompareSiteFeatureViewModel product)
        {
            // A null feature row hashes to 0.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null feature name adds 0 to the hash.
            int hashProductName = product.SiteFeatureName == null ? 0 : product.SiteFeatureName.GetHashCode();

            // Requires ServerRelativeUrl to be non-null; otherwise this call raises
            // NullReferenceException.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            // An int's hash is the int itself, so a SiteFeatureUniqueId of 20 adds 20.
            int hashProductCode1 = product.SiteFeatureUniqueId.GetHashCode();

            // Combines the three parts with XOR: with parts 6, 10 and 20, 6 ^ 10 = 12, and 12 ^ 20
            // = 24. The same feature seen in two jobs lands in one bucket, and Equals separates
            // the rows through JobId.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
