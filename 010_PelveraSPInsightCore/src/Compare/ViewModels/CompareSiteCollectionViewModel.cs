using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Site Collection view model
    /// </summary>
    public class CompareSiteCollectionViewModel
    {
        /// <summary>
        /// Site Collection url
        /// </summary>
        [DisplayName("Url")]
        public string Url { get; set; }

        /// <summary>
        /// Site Collection Server relative url
        /// </summary>
        public string ServerRelativeUrl { get; set; }

        /// <summary>
        /// Site Collection Server ID
        /// </summary>
        public string SiteCollectionId { get; set; }

        /// <summary>
        /// Site Collection Server Unique Id
        /// </summary>
        public int SiteCollectionUniqueId { get; set; }

        /// <summary>
        /// Compare job Id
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
        /// Title shown for the site collection, and the job id of its first linked target
        /// </summary>
        public string Title { get; set; }
        public int TargetSite { get; set; }
    }

    /// <summary>
    /// CompareSiteCollectionComparer
    /// </summary>
    public class CompareSiteCollectionComparer : IEqualityComparer<CompareSiteCollectionViewModel>
    {
        #region IEqualityComparer<CompareSiteCollectionViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareSiteCollectionViewModel x, CompareSiteCollectionViewModel y)
        {
            // The same instance, or two nulls, counts as equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // Exactly one side is null, so the rows are unequal and no property is read.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // Rows match on id, UniqueId, server-relative URL, job, Flag and Difference.
            return x.SiteCollectionId == y.SiteCollectionId && x.SiteCollectionUniqueId == y.SiteCollectionUniqueId  && x.ServerRelativeUrl == y.ServerRelativeUrl  && x.ServerRelativeUrl == x.ServerRelativeUrl  && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCodes
        /// </summary>
        public int GetHashCode(CompareSiteCollectionViewModel product)
        {
            // A null row hashes to 0, consistent with two nulls being equal.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null SiteCollectionId adds 0 instead of throwing.
            int hashProductName = product.SiteCollectionId == null ? 0 : product.SiteCollectionId.GetHashCode();

            // ServerRelativeUrl is hashed without a null check, so it must be set.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            int hashProductCode1 = product.SiteCollectionUniqueId.GetHashCode();

            // XOR of three parts. For example, 6 ^ 6 ^ 9 = 9, because equal parts cancel.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
