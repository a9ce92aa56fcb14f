/*
 * Describes one site-column row of a compare job and how two rows are matched.
 * CompareSiteColumnViewModel carries the site identity, the column identity, the job id and the
 * Flag and Difference strings. CompareSiteColumnComparer plugs into IEqualityComparer-aware APIs
 * such as Distinct, Except or HashSet. It treats rows as equal when nine fields match, and it
 * hashes three of those fields so that equal rows always share a hash.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare SiteColumn ViewModel
    /// </summary>
    public class CompareSiteColumnViewModel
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
        /// SiteColumn Id
        /// </summary>
        public string SiteColumnId { get; set; }

        /// <summary>
        /// SiteColumn UniqueId
        /// </summary>
        public int SiteColumnUniqueId { get; set; }

        /// <summary>
        /// SiteColumn Name
        /// </summary>
        [DisplayName("Name")]
        public string SiteColumnName { get; set; }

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
    /// Value comparer for site-column rows. Url and IsSource play no part, so a source row and a
    /// target row with otherwise identical fields are merged as one.
    /// </summary>
    public class CompareSiteColumnComparer : IEqualityComparer<CompareSiteColumnViewModel>
    {
        #region IEqualityComparer<CompareSiteColumnViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareSiteColumnViewModel x, CompareSiteColumnViewModel y)
        {

            // Both references point to the same object, or both are null.
            if (Object.ReferenceEquals(x, y)) return true;

            // A single null side makes the pair unequal and protects the field reads below.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // Each string uses ordinal, case-sensitive ==, so "Title" and "title" differ, while
            // two null names match.
            return x.SiteUniqueId == y.SiteUniqueId && x.SiteColumnUniqueId == y.SiteColumnUniqueId && x.SiteColumnId == y.SiteColumnId && x.SiteColumnName == y.SiteColumnName && x.ServerRelativeUrl == y.ServerRelativeUrl && x.SiteId == y.SiteId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(CompareSiteColumnViewModel product)
        {
            // Null input hashes to 0.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null column name adds 0.
            int hashProductName = product.SiteColumnName == null ? 0 : product.SiteColumnName.GetHashCode();

            // This line needs a non-null ServerRelativeUrl; a null value throws
            // NullReferenceException during hashing.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            // An int hashes to itself, so a SiteColumnUniqueId of 12 adds 12.
            int hashProductCode1 = product.SiteColumnUniqueId.GetHashCode();

            // Combines the three parts with XOR; for example, 5 ^ 3 ^ 12 = 10. Because JobId, Flag
            // and Difference are left out, rows from different jobs for the same column collide
            // and are split by Equals.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
