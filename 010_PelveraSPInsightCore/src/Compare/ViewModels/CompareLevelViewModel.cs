/*
 * Holds one permission-level row of a compare job, plus a comparer that decides when two such rows
 * count as the same. ComparePermissionLevelViewModel is a plain property bag, with DisplayName
 * labels on Url and ServerRelativeUrl. ComparePermissionLevelComparer implements IEqualityComparer
 * so that LINQ set operations or hash-based collections can match rows by value instead of by
 * reference. Equals checks nine fields, while GetHashCode mixes only three of them, all drawn from
 * those nine. That keeps the two methods consistent: rows that are equal always get the same hash.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare PermissionLevel ViewModel
    /// </summary>
    public class ComparePermissionLevelViewModel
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
        /// PermissionLevel Id
        /// </summary>
        public string PermissionLevelId { get; set; }

        /// <summary>
        /// PermissionLevel UniqueId
        /// </summary>
        public int PermissionLevelUniqueId { get; set; }

        /// <summary>
        /// PermissionLevel Name
        /// </summary>
        public string PermissionLevelName { get; set; }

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
    /// Matches rows by field values. Equals and GetHashCode must stay in step, so any field added
    /// to the hash must also be checked in Equals.
    /// </summary>
    public class ComparePermissionLevelComparer : IEqualityComparer<ComparePermissionLevelViewModel>
    {
        #region IEqualityComparer<ComparePermissionLevelViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(ComparePermissionLevelViewModel x, ComparePermissionLevelViewModel y)
        {

            // Catches the same instance, and also the case where both sides are null, so two nulls
            // compare equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // If exactly one side is null, the rows differ. This check also keeps the property
            // reads below from dereferencing null.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // Url and IsSource are not compared, so a source row and a target row that agree on
            // the other nine fields count as equal. String == is ordinal and case-sensitive, and
            // null equals only null.
            return x.SiteUniqueId == y.SiteUniqueId && x.PermissionLevelUniqueId == y.PermissionLevelUniqueId && x.PermissionLevelId == y.PermissionLevelId && x.PermissionLevelName == y.PermissionLevelName && x.ServerRelativeUrl == y.ServerRelativeUrl && x.SiteId == y.SiteId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(ComparePermissionLevelViewModel product)
        {
            // A null row hashes to 0, in line with Equals treating two nulls as equal.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null name contributes 0 instead of throwing.
            int hashProductName = product.PermissionLevelName == null ? 0 : product.PermissionLevelName.GetHashCode();

            // ServerRelativeUrl must be non-null before the row is hashed; a null value here
            // raises NullReferenceException.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            // Int32.GetHashCode returns the value itself, so a unique id of 42 contributes 42.
            int hashProductCode1 = product.PermissionLevelUniqueId.GetHashCode();

            // XOR is order-independent, and equal parts cancel: a name hash of 7, a url hash of 7
            // and an id of 0 give 0. Rows that differ only in Flag, Difference or JobId get the
            // same hash, and Equals then tells them apart.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
