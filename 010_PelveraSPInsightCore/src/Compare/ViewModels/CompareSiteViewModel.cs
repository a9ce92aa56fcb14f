/*
 * Holds one site row of a compare job and the comparer that matches site rows by value.
 * CompareSiteViewModel has Url, ServerRelativeUrl, Id and SiteUniqueId for the site, plus the job
 * id, the Flag and Difference values and IsSource. CompareSiteComparer, declared partial, compares
 * seven fields, Url among them. Its hash uses Url, ServerRelativeUrl and SiteUniqueId, all of
 * which Equals also checks.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare Site ViewModel
    /// </summary>
    public class CompareSiteViewModel
    {
        /// <summary>
        /// Site url
        /// </summary>
        [DisplayName("Url")]
        public string Url { get; set; }

        /// <summary>
        /// Server Relative Url
        /// </summary>
        public string ServerRelativeUrl { get; set; }

        /// <summary>
        /// SiteUrl Id
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// SiteUrl UniqueId
        /// </summary>
        public int SiteUniqueId { get; set; }

        /// <summary>
        /// ComparJob Id
        /// </summary>
        public int JobId { get; set; }

        /// <summary>
        /// Flag
        /// </summary>
        public string Flag { get; set; }

        /// <summary>
        /// Difference
        /// </summary>
        public string Difference { get; set; }

        /// <summary>
        /// Is Source site ?
        /// </summary>
        public bool IsSource { get; set; }
    }

    public partial class CompareSiteComparer : IEqualityComparer<CompareSiteViewModel>
    {
        #region IEqualityComparer<CompareSiteViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareSiteViewModel x, CompareSiteViewModel y)
        {
            // Identical references, including two nulls, are equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // One null side means the rows differ, and the property reads below are skipped.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // Unlike the other site-level comparers, Url is part of equality here; only IsSource
            // is ignored, so a source row and a target row can still match. Strings use ordinal,
            // case-sensitive ==.
            return x.SiteUniqueId == y.SiteUniqueId && x.ServerRelativeUrl == y.ServerRelativeUrl && x.Url == y.Url && x.Id == y.Id && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(CompareSiteViewModel product)
        {
            // A null row hashes to 0.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null Url contributes 0.
            int hashProductName = product.Url == null ? 0 : product.Url.GetHashCode();

            // ServerRelativeUrl must be non-null; a null value throws NullReferenceException.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            // SiteUniqueId hashes to itself, so 5 adds 5.
            int hashProductCode1 = product.SiteUniqueId.GetHashCode();

            // XOR of the parts, for example 6 ^ 6 ^ 5 = 5. Two rows of the same site in different
            // jobs hash alike, and Equals separates them by JobId.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
