/*
 * View row for one list event receiver in a comparison, plus an equality comparer over its
 * identity and result fields. The comparer ignores ListId, ListUrl, ImageUrl and IsSource, so a
 * source row and a target row with otherwise matching values count as equal, as LINQ Distinct,
 * Except or Intersect would need.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    public class CompareEventRecieverViewModel
    {
        public int ListUniqueId { get; set; }

        public String ListId { get; set; }

        public int JobId { get; set; }

        /// <summary>
        /// DisplayName supplies "Name" as this property's label wherever display metadata is read.
        /// </summary>
        [DisplayName("Name")]
        public String ListName { get; set; }

        public String ListUrl { get; set; }

        public String ListEventRecieverId { get; set; }

        public int ListEventRecieverUniqueId { get; set; }

        public String ListEventRecieverName { get; set; }

        public String Flag { get; set; }

        public String Difference { get; set; }

        public String ParentWebUrl { get; set; }

        public String ImageUrl { get; set; }

        public bool IsSource { get; set; }
    }
    public class CompareListEventRecieverComparer : IEqualityComparer<CompareEventRecieverViewModel>
    {
        public bool Equals(CompareEventRecieverViewModel x, CompareEventRecieverViewModel y)
        {
            // The same reference, including both null, is equal, and one null alone is not;
            // strings compare with ==, so matching is ordinal and case-sensitive.
            if (Object.ReferenceEquals(x, y)) return true;
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null)) return false;
            return x.ListUniqueId == y.ListUniqueId &&
            x.ListEventRecieverUniqueId == y.ListEventRecieverUniqueId &&
            x.ListName == y.ListName && x.ListEventRecieverName == y.ListEventRecieverName && x.ParentWebUrl == y.ParentWebUrl && x.ListEventRecieverId == y.ListEventRecieverId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        public int GetHashCode(CompareEventRecieverViewModel product)
        {
            if (Object.ReferenceEquals(product, null)) return 0;

            // XOR of three parts, each null string counting 0; for example, receiver unique id 7
            // with both strings null hashes to 7. JobId, Flag and Difference are compared but not
            // hashed, so rows differing only there share a hash and Equals tells them apart.
            int hashProductCode = product.ListEventRecieverName == null ? 0 : product.ListEventRecieverName.GetHashCode();
            int hashParentWebUrl = product.ParentWebUrl == null ? 0 : product.ParentWebUrl.GetHashCode();
            int hashProductLoadDate = product.ListEventRecieverUniqueId.GetHashCode();

            return hashProductCode ^ hashParentWebUrl ^ hashProductLoadDate;
        }
    }
}
