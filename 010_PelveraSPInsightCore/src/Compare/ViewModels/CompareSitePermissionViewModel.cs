/*
 * Carries one site-permission row of a compare job and the logic for deciding whether two rows are
 * the same. CompareSitePermissionViewModel groups the site's url, ids and unique id with the
 * permission's id, unique id and name, plus the job id and the Flag, Difference and IsSource
 * values. CompareSitePermissionComparer lets IEqualityComparer consumers, such as Distinct,
 * Intersect or a Dictionary, match rows on nine fields. Its hash is made from three of those
 * fields, so equal rows always hash the same.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare SitePermission ViewModel
    /// </summary>
    public class CompareSitePermissionViewModel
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
        /// SitePermission Id
        /// </summary>
        public string SitePermissionId { get; set; }

        /// <summary>
        /// SitePermission UniqueId
        /// </summary>
        public int SitePermissionUniqueId { get; set; }

        /// <summary>
        /// SitePermission Name
        /// </summary>
        [DisplayName("Name")]
        public string SitePermissionName { get; set; }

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
    /// Value-based comparer for permission rows. Url and IsSource are excluded, so rows from the
    /// source side and the target side that agree elsewhere compare equal.
    /// </summary>
    public class CompareSitePermissionComparer : IEqualityComparer<CompareSitePermissionViewModel>
    {
        #region IEqualityComparer<CompareSitePermissionViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareSitePermissionViewModel x, CompareSitePermissionViewModel y)
        {

            // Equal when both arguments are the same instance or both are null.
            if (Object.ReferenceEquals(x, y)) return true;

            // Exactly one null argument returns false and avoids dereferencing it.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // All nine comparisons must hold. Strings use ordinal, case-sensitive ==, and two null
            // names are equal.
            return x.SiteUniqueId == y.SiteUniqueId && x.SitePermissionUniqueId == y.SitePermissionUniqueId && x.SitePermissionId == y.SitePermissionId && x.SitePermissionName == y.SitePermissionName  && x.ServerRelativeUrl == y.ServerRelativeUrl && x.SiteId == y.SiteId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(CompareSitePermissionViewModel product)
        {
            // A null row hashes to 0.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null permission name contributes 0.
            int hashProductName = product.SitePermissionName == null ? 0 : product.SitePermissionName.GetHashCode();

            // ServerRelativeUrl is hashed directly, so it has to be non-null, or
            // NullReferenceException is thrown.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            // Int32 hashes to its own value: a SitePermissionUniqueId of 3 adds 3.
            int hashProductCode1 = product.SitePermissionUniqueId.GetHashCode();

            // XOR of the three parts; for example, 8 ^ 1 ^ 3 = 10. Since JobId, Flag and
            // Difference are not hashed, rows for the same permission in different jobs share a
            // bucket and Equals splits them.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
