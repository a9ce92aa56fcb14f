/*
 * View row for one list content type in a comparison, plus an equality comparer. The comparer
 * skips ListId, ListUrl, ImageUrl and IsSource, so a source row and a target row with matching
 * remaining values count as equal under LINQ set operations that take this comparer.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    public class CompareListContentTypeViewModel
    {
        public int ListUniqueId { get; set; }

        public String ListId { get; set; }

        public int JobId { get; set; }

        /// <summary>
        /// Labelled "Name" through DisplayName.
        /// </summary>
        [DisplayName("Name")]
        public String ListName { get; set; }

        public String ListUrl { get; set; }

        public String ListContentTypeId { get; set; }

        public int ListContentTypeUniqueId { get; set; }

        public String ListContentTypeName { get; set; }

        public String Flag { get; set; }

        public String Difference { get; set; }

        public String ParentWebUrl { get; set; }

        public String ImageUrl { get; set; }

        public bool IsSource { get; set; }
    }
    public class CompareListContentTypeComparer : IEqualityComparer<CompareListContentTypeViewModel>
    {
        public bool Equals(CompareListContentTypeViewModel x, CompareListContentTypeViewModel y)
        {
            // The same reference, including both null, is equal; one null alone is not. Strings
            // compare with ==, ordinal and case-sensitive.
            if (Object.ReferenceEquals(x, y)) return true;
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null)) return false;
            return x.ListUniqueId == y.ListUniqueId &&
            x.ListContentTypeUniqueId == y.ListContentTypeUniqueId &&
            x.ListName == y.ListName && x.ListContentTypeName == y.ListContentTypeName && x.ParentWebUrl == y.ParentWebUrl && x.ListContentTypeId == y.ListContentTypeId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;

        }

        public int GetHashCode(CompareListContentTypeViewModel product)
        {
            if (Object.ReferenceEquals(product, null)) return 0;

            // XOR of the content type name and parent web URL hashes, each 0 when null, with the
            // content type unique id; for example, id 4 with both strings null gives 4. JobId,
            // Flag and Difference are compared but not hashed, so such rows collide and Equals
            // separates them.
            int hashProductCode = product.ListContentTypeName == null ? 0 : product.ListContentTypeName.GetHashCode();
            int hashParentWebUrl = product.ParentWebUrl == null ? 0 : product.ParentWebUrl.GetHashCode();
            int hashProductLoadDate = product.ListContentTypeUniqueId.GetHashCode();

            return hashProductCode ^ hashParentWebUrl ^ hashProductLoadDate;
        }
    }
}
