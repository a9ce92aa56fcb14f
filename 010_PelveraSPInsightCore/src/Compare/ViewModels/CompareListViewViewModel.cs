using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare SPView ViewModel
    /// </summary>
    public class CompareListViewViewModel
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
        /// ListName
        /// </summary>
        [DisplayName("Name")]
        public string ListName { get; set; }

        /// <summary>
        /// Gets or sets the list URL.
        /// </summary>
        /// <value>The list URL.</value>
        public string ListUrl { get; set; }

        /// <summary>
        /// ListViewId
        /// </summary>
        public string ListViewId { get; set; }

        /// <summary>
        /// View UniqueId
        /// </summary>
        public int ListViewUniqueId { get; set; }

        /// <summary>
        /// List view URL
        /// </summary>
        public string ListViewUrl { get; set; }

        /// <summary>
        /// Flag
        /// </summary>
        public string Flag { get; set; }

        /// <summary>
        /// Difference
        /// </summary>
        public string Difference { get; set; }

        /// <summary>
        /// Parent Web URL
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
    /// Matches view rows inside a compare job. Flag and Difference are part of the match, so the
    /// same view with a different flag is a separate row. ListUrl, ImageUrl and IsSource do not
    /// affect the match.
    /// </summary>
    public class CompareListViewViewComparer : IEqualityComparer<CompareListViewViewModel>
    {
        #region IEqualityComparer<CompareListViewViewModel> Members

        /// <summary>
        /// Equals
        /// </summary>
        public bool Equals(CompareListViewViewModel x, CompareListViewViewModel y)
        {

            // The same instance, or two nulls, counts as equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // Exactly one side is null, so the rows are unequal and no property is read.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // Nine fields must all agree. Every field hashed below is among them, so rows that
            // compare equal always hash equal.
            return x.ListUniqueId == y.ListUniqueId && x.ListViewUniqueId == y.ListViewUniqueId && x.ListName == y.ListName && x.ListViewUrl == y.ListViewUrl && x.ParentWebUrl == y.ParentWebUrl && x.ListViewId == y.ListViewId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;

        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(CompareListViewViewModel product)
        {
            // A null row hashes to 0, which matches Equals treating two nulls as equal.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null ListViewUrl adds 0 instead of throwing.
            int hashProductName = product.ListViewUrl == null ? 0 : product.ListViewUrl.GetHashCode();

            // A null ParentWebUrl adds 0 instead of throwing.
            int hashProductCode = product.ParentWebUrl == null ? 0 : product.ParentWebUrl.GetHashCode();

            int hashProductCode1 = product.ListViewUniqueId.GetHashCode();

            // If two parts are equal they cancel under XOR. For example, 7 ^ 7 ^ 2 = 2.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
