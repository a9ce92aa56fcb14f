/*
 * Represents one web part row of a compare job and the comparer that matches such rows.
 * CompareWebPartViewModel combines site identity, web part identity and name, the job id and the
 * Flag and Difference values; it has no IsSource property. CompareSiteWebPartComparer, used
 * through IEqualityComparer, needs nine fields to match. Its hash is built from the web part name,
 * the server-relative URL and the web part unique id, all of which Equals also compares.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare WebPart ViewModel
    /// </summary>
    public class CompareWebPartViewModel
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
        /// WebPart Id
        /// </summary>
        public string WebPartId { get; set; }

        /// <summary>
        /// WebPart UniqueId
        /// </summary>
        public int WebPartUniqueId { get; set; }

        /// <summary>
        /// WebPart Name
        /// </summary>
        public string WebPartName { get; set; }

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
    /// Web part row comparer. Url is not used in either equality or hashing.
    /// </summary>
    public class CompareSiteWebPartComparer : IEqualityComparer<CompareWebPartViewModel>
    {
        #region IEqualityComparer<CompareWebPartViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareWebPartViewModel x, CompareWebPartViewModel y)
        {

            // The same reference, or both arguments null, counts as equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // A null on one side only returns false.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // All nine fields must match; WebPartName and the other strings compare ordinally and
            // case-sensitively.
            return x.SiteUniqueId == y.SiteUniqueId && x.WebPartUniqueId == y.WebPartUniqueId && x.WebPartId == y.WebPartId && x.WebPartName == y.WebPartName  && x.ServerRelativeUrl == y.ServerRelativeUrl && x.SiteId == y.SiteId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCodes
        /// </summary>
        public int GetHashCode(CompareWebPartViewModel product)
        {
            // A null row hashes to 0.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null web part name contributes 0.
            int hashProductName = product.WebPartName == null ? 0 : product.WebPartName.GetHashCode();

            // ServerRelativeUrl must be set; if it is null, this call throws
            // NullReferenceException.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            // The int unique id hashes to itself; 9 contributes 9.
            int hashProductCode1 = product.WebPartUniqueId.GetHashCode();

            // XOR combination, for example 1 ^ 2 ^ 9 = 10. Rows that differ only in JobId, Flag or
            // Difference share a hash and depend on Equals to be told apart.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
