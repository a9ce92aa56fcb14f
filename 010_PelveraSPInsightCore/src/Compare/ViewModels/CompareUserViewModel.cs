using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare SiteUser ViewModel
    /// </summary>
    public class CompareUserViewModel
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
        /// SiteUser Id
        /// </summary>
        public string UserId { get; set; }

        /// <summary>
        /// SiteUser UniqueId
        /// </summary>
        public int UserUniqueId { get; set; }

        /// <summary>
        /// SiteUser Name
        /// </summary>
        public string UserName { get; set; }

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
    /// Matches user rows. Url and IsSource are excluded from the match.
    /// </summary>
    public class CompareSiteUserComparer : IEqualityComparer<CompareUserViewModel>
    {
        #region IEqualityComparer<CompareUserViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareUserViewModel x, CompareUserViewModel y)
        {

            // The same instance, or two nulls, counts as equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // Exactly one side is null, so the rows are unequal and no property is read.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // Nine fields must agree. UserName compares case-sensitively, so names differing only
            // in case do not match.
            return x.SiteUniqueId == y.SiteUniqueId && x.UserUniqueId == y.UserUniqueId && x.UserId == y.UserId && x.UserName == y.UserName  && x.ServerRelativeUrl == y.ServerRelativeUrl && x.SiteId == y.SiteId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(CompareUserViewModel product)
        {
            // A null row hashes to 0, consistent with two nulls being equal.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null UserName adds 0.
            int hashProductName = product.UserName == null ? 0 : product.UserName.GetHashCode();

            // ServerRelativeUrl is hashed without a null check, so it must be set.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            int hashProductCode1 = product.UserUniqueId.GetHashCode();

            // XOR ignores order. For example, 6 ^ 1 ^ 1 = 6.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
