/*
 * Describes one site-template row in a compare job and the comparer that matches such rows.
 * CompareSiteTemplateViewModel holds the site and template identifiers, the template name, the job
 * id and the Flag and Difference text, along with IsSource. CompareSiteTemplateComparer works with
 * IEqualityComparer-based APIs. It requires nine fields to match for equality, and it hashes the
 * template name, the server-relative URL and the template unique id.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare SiteTemplate ViewModel
    /// </summary>
    public class CompareSiteTemplateViewModel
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
        /// SiteTemplate Id
        /// </summary>
        public string SiteTemplateId { get; set; }

        /// <summary>
        /// SiteTemplate UniqueId
        /// </summary>
        public int SiteTemplateUniqueId { get; set; }

        /// <summary>
        /// SiteTemplate Name
        /// </summary>
        [DisplayName("Name")]
        public string SiteTemplateName { get; set; }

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
    /// Template-row comparer. It ignores Url and IsSource, so a source row and a target row holding
    /// the same data count as one.
    /// </summary>
    public class CompareSiteTemplateComparer : IEqualityComparer<CompareSiteTemplateViewModel>
    {
        #region IEqualityComparer<CompareSiteTemplateViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareSiteTemplateViewModel x, CompareSiteTemplateViewModel y)
        {
            // Same instance, or both null, is equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // A lone null on either side gives false before any property access.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // All nine fields must be equal. String fields are compared ordinally and with case,
            // and null matches only null.
            return x.SiteUniqueId == y.SiteUniqueId && x.SiteTemplateUniqueId == y.SiteTemplateUniqueId && x.SiteTemplateId == y.SiteTemplateId && x.SiteTemplateName == y.SiteTemplateName  && x.ServerRelativeUrl == y.ServerRelativeUrl && x.SiteId == y.SiteId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(CompareSiteTemplateViewModel product)
        {
            // Null input hashes to 0.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null template name adds 0.
            int hashProductName = product.SiteTemplateName == null ? 0 : product.SiteTemplateName.GetHashCode();

            // A null ServerRelativeUrl causes NullReferenceException here, so the property must be
            // set before hashing.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            // The template unique id contributes its own value; 30 adds 30.
            int hashProductCode1 = product.SiteTemplateUniqueId.GetHashCode();

            // XOR mix: with parts 4, 4 and 30, the first two cancel and the result is 30. Rows
            // differing only in job, Flag or Difference collide and are told apart by Equals.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
