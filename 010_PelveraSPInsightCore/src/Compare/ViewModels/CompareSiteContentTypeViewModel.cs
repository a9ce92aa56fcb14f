/*
 * Represents one site content type row in a compare job, together with the rules for matching two
 * such rows. CompareSiteContentTypeViewModel is a mutable property bag, with Url and
 * ServerRelativeUrl labelled for display. CompareSiteContentTypeComparer gives IEqualityComparer
 * semantics: Equals requires nine fields to match, and GetHashCode mixes the content type name,
 * the server-relative URL and the content type unique id. Every hashed field is also compared,
 * which keeps hash-based lookups consistent.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare SiteContentType ViewModel
    /// </summary>
    public class CompareSiteContentTypeViewModel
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
        /// SiteContentType Id
        /// </summary>
        public string SiteContentTypeId { get; set; }

        /// <summary>
        /// SiteContentType UniqueId
        /// </summary>
        public int SiteContentTypeUniqueId { get; set; }

        /// <summary>
        /// SiteContentType Name
        /// </summary>
        public string SiteContentTypeName { get; set; }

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
    /// Compares content type rows by value. Url and IsSource are ignored, so one row from the
    /// source side and one from the target side can be treated as the same entry.
    /// </summary>
    public class CompareSiteContentTypeComparer : IEqualityComparer<CompareSiteContentTypeViewModel>
    {
        #region IEqualityComparer<CompareSiteContentTypeViewModel> Members

        /// <summary>
        /// Equals
        /// </summary>
        public bool Equals(CompareSiteContentTypeViewModel x, CompareSiteContentTypeViewModel y)
        {

            // Identical references, including a pair of nulls, are equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // A null on only one side yields false before any property is read.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // All nine checks must pass; string fields compare ordinally and case-sensitively, and
            // a null value matches only another null.
            return x.SiteUniqueId == y.SiteUniqueId && x.SiteContentTypeUniqueId == y.SiteContentTypeUniqueId && x.SiteContentTypeId == y.SiteContentTypeId && x.SiteContentTypeName == y.SiteContentTypeName && x.ServerRelativeUrl == y.ServerRelativeUrl && x.SiteId == y.SiteId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(CompareSiteContentTypeViewModel product)
        {
            // A null row gets hash 0.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A missing content type name contributes 0.
            int hashProductName = product.SiteContentTypeName == null ? 0 : product.SiteContentTypeName.GetHashCode();

            // ServerRelativeUrl has to be set: if it is null, hashing throws
            // NullReferenceException.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            // The int unique id hashes to its own value, so 7 contributes 7.
            int hashProductCode1 = product.SiteContentTypeUniqueId.GetHashCode();

            // Mixes the parts with XOR, which ignores order and cancels identical parts: with
            // parts 9, 9 and 4 the result is 4. Rows that differ only in JobId, Flag or Difference
            // share a hash and rely on Equals to separate them.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
