/*
 * Defines a site-page row of a compare job and a comparer that matches such rows by value. Unlike
 * most rows here, CompareSitePagesViewModel has no IsSource flag, and the page carries a title
 * rather than a name. CompareSitePagesComparer makes rows equal when nine fields agree, and it
 * hashes the page title, the server-relative URL and the page unique id, all of which are among
 * the compared fields.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// One site page as it appears in a compare job, keyed by the site and page ids plus the job
    /// id.
    /// </summary>
    public class CompareSitePagesViewModel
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
        /// SitePage Id
        /// </summary>
        public string SitePageId { get; set; }

        /// <summary>
        /// SitePage UniqueId
        /// </summary>
        public int SitePageUniqueId { get; set; }

        /// <summary>
        /// SitePage Title
        /// </summary>
        public string SitePageTitle { get; set; }

        /// <summary>
        /// Flag
        /// </summary>
        public string Flag { get; set; }

        /// <summary>
        /// Difference
        /// </summary>
        public string Difference { get; set; }
    }


    /// <summary>
    /// IEqualityComparer for page rows. Url takes no part in equality or hashing.
    /// </summary>
    public class CompareSitePagesComparer : IEqualityComparer<CompareSitePagesViewModel>
    {
        #region IEqualityComparer<CompareSitePagesViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareSitePagesViewModel x, CompareSitePagesViewModel y)
        {

            // The same reference, or two nulls, counts as equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // A single null argument means not equal.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // Checks nine fields; SitePageTitle is compared ordinally and case-sensitively, so a
            // title that differs only in case counts as a different page.
            return x.SiteUniqueId == y.SiteUniqueId && x.SitePageUniqueId == y.SitePageUniqueId && x.SitePageId == y.SitePageId && x.SitePageTitle == y.SitePageTitle  && x.ServerRelativeUrl == y.ServerRelativeUrl && x.SiteId == y.SiteId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(CompareSitePagesViewModel product)
        {
            // A null row hashes to 0.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null page title contributes 0.
            int hashProductName = product.SitePageTitle == null ? 0 : product.SitePageTitle.GetHashCode();

            // ServerRelativeUrl must not be null here; a null value throws NullReferenceException.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            // The page unique id hashes to itself; 15 adds 15.
            int hashProductCode1 = product.SitePageUniqueId.GetHashCode();

            // XOR of the three parts, such as 2 ^ 13 ^ 15 = 0. Rows that differ only in JobId,
            // Flag or Difference collide and are resolved by Equals.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
