/*
 * Equality comparer for CompareListViewModel that matches items by UniqueId, Title and
 * ParentWebUrl, with a hash built from the two string fields.
 */
using System;
using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Compare List ViewModel comparer
    /// </summary>
    public class CompareListView : IEqualityComparer<CompareListViewModel>
    {
        #region IEqualityComparer<CompareListViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareListViewModel x, CompareListViewModel y)
        {

            // The same instance, or two nulls, counts as equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // If exactly one side is null, the items are not equal.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // Only these three fields decide equality. String == is ordinal and case-sensitive.
            return x.UniqueId == y.UniqueId && x.Title == y.Title && x.ParentWebUrl == y.ParentWebUrl;
        }

        /// <summary>
        /// HashCode
        /// </summary>
        public int GetHashCode(CompareListViewModel product)
        {
            if (Object.ReferenceEquals(product, null)) return 0;

            int hashProductName = product.Title == null ? 0 : product.Title.GetHashCode();

            // A null ParentWebUrl adds 0 instead of throwing.
            int hashProductCode = product.ParentWebUrl == null ? 0 : product.ParentWebUrl.GetHashCode();

            // UniqueId is compared but not hashed, so items sharing Title and ParentWebUrl collide
            // and are separated by Equals. When both strings are null the hash is 0.
            return hashProductName ^ hashProductCode;
        }

        #endregion
    }
}
