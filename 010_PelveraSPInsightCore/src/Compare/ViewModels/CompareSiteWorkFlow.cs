/*
 * Models one site-workflow row of a compare job and defines matching for such rows.
 * CompareSiteWorkflowViewModel stores the site's url, ids and unique id with the workflow's id,
 * unique id and name, plus the job id and the Flag and Difference strings; it has no IsSource
 * property. CompareSiteWorkflowComparer serves IEqualityComparer consumers. It checks nine fields
 * in Equals and hashes the workflow name, the server-relative URL and the workflow unique id, so
 * equal rows always hash the same.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare SiteWorkflow ViewModel
    /// </summary>
    public class CompareSiteWorkflowViewModel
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
        /// SiteWorkflow Id
        /// </summary>
        public string SiteWorkflowId { get; set; }

        /// <summary>
        /// SiteWorkflow UniqueId
        /// </summary>
        public int SiteWorkflowUniqueId { get; set; }

        /// <summary>
        /// SiteWorkflow Name
        /// </summary>
        public string SiteWorkflowName { get; set; }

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
    /// CompareSiteWorkflowComparer
    /// </summary>
    public class CompareSiteWorkflowComparer : IEqualityComparer<CompareSiteWorkflowViewModel>
    {
        #region IEqualityComparer<CompareSiteWorkflowViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareSiteWorkflowViewModel x, CompareSiteWorkflowViewModel y)
        {
            // The same object, or two nulls, is equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // Exactly one null returns false, which also keeps the field reads below from hitting
            // null.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // Nine fields must all match; Url is not among them. String comparison is ordinal and
            // case-sensitive, and a null workflow name equals only another null.
            return x.SiteUniqueId == y.SiteUniqueId && x.SiteWorkflowUniqueId == y.SiteWorkflowUniqueId && x.SiteWorkflowId == y.SiteWorkflowId && x.SiteWorkflowName == y.SiteWorkflowName  && x.ServerRelativeUrl == y.ServerRelativeUrl && x.SiteId == y.SiteId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCodes
        /// </summary>
        public int GetHashCode(CompareSiteWorkflowViewModel product)
        {
            // A null row yields hash 0.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null workflow name adds 0.
            int hashProductName = product.SiteWorkflowName == null ? 0 : product.SiteWorkflowName.GetHashCode();

            // Hashing requires a non-null ServerRelativeUrl; a null value raises
            // NullReferenceException.
            int hashProductCode = product.ServerRelativeUrl.GetHashCode();

            // The workflow unique id hashes to its value; 11 adds 11.
            int hashProductCode1 = product.SiteWorkflowUniqueId.GetHashCode();

            // XOR of the three parts, for example 3 ^ 8 ^ 11 = 0. Rows for one workflow in
            // different jobs, or with different Flag or Difference values, collide and are
            // separated by Equals.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
