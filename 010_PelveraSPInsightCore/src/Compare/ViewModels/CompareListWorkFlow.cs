using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare WorkflowAssociation ViewModel
    /// </summary>
    public class CompareWorkflowAssociationViewModel
    {
        /// <summary>
        /// List UniqueId
        /// </summary>
        public int ListUniqueId { get; set; }

        /// <summary>
        /// List Id
        /// </summary>
        public string ListId { get; set; }

        /// <summary>
        /// Compare job Id
        /// </summary>
        public int JobId { get; set; }

        /// <summary>
        /// List Name
        /// </summary>
        [DisplayName("Name")]
        public string ListName { get; set; }

        /// <summary>
        /// List Url
        /// </summary>
        public string ListUrl { get; set; }

        /// <summary>
        /// WorkflowAssociation Id
        /// </summary>
        public string WorkflowAssociationId { get; set; }

        /// <summary>
        /// WorkflowAssociation UniqueId
        /// </summary>
        public int WorkflowAssociationUniqueId { get; set; }

        /// <summary>
        /// WorkflowAssociation Name
        /// </summary>
        public string WorkflowAssociationName { get; set; }

        /// <summary>
        /// Flag
        /// </summary>
        public string Flag { get; set; }

        /// <summary>
        /// Difference
        /// </summary>
        public string Difference { get; set; }

        /// <summary>
        /// ParentWeb Url
        /// </summary>
        public string ParentWebUrl { get; set; }

        /// <summary>
        /// ImageUrl
        /// </summary>
        public string ImageUrl { get; set; }

        /// <summary>
        /// Is Source ?
        /// </summary>
        public bool IsSource { get; set; }
    }

    /// <summary>
    /// Matches workflow association rows. Flag, Difference and JobId are part of the match, while
    /// ListUrl, ImageUrl and IsSource are ignored.
    /// </summary>
    public class CompareListWorkflowComparer : IEqualityComparer<CompareWorkflowAssociationViewModel>
    {
        #region IEqualityComparer<CompareWorkflowAssociationViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareWorkflowAssociationViewModel x, CompareWorkflowAssociationViewModel y)
        {

            // The same instance, or two nulls, counts as equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // Exactly one side is null, so the rows are unequal and no property is read.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // All nine fields must agree, using ordinal, case-sensitive string comparison. The
            // name, URL and UniqueId that feed the hash are all included here.
            return x.ListUniqueId == y.ListUniqueId && x.WorkflowAssociationUniqueId == y.WorkflowAssociationUniqueId && x.ListName == y.ListName && x.WorkflowAssociationName == y.WorkflowAssociationName && x.ParentWebUrl == y.ParentWebUrl && x.WorkflowAssociationId == y.WorkflowAssociationId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(CompareWorkflowAssociationViewModel product)
        {
            // A null row hashes to 0, consistent with two nulls being equal.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null association name adds 0.
            int hashProductName = product.WorkflowAssociationName == null ? 0 : product.WorkflowAssociationName.GetHashCode();

            // A null ParentWebUrl adds 0.
            int hashProductCode = product.ParentWebUrl == null ? 0 : product.ParentWebUrl.GetHashCode();

            int hashProductCode1 = product.WorkflowAssociationUniqueId.GetHashCode();

            // XOR ignores the order of the three parts. For example, 4 ^ 1 ^ 2 = 7.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
