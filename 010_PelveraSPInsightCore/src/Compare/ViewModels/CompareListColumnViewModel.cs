/*
 * View row for one list column in a comparison, plus an equality comparer. The comparer leaves out
 * ListId, ListUrl, ImageUrl and IsSource, so a source row and a target row that agree on
 * everything else count as equal.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    public class CompareListColumnViewModel
    {
        public int ListUniqueId { get; set; }

        public String ListId { get; set; }

        public int JobId { get; set; }

        /// <summary>
        /// Shown with the label "Name" through DisplayName.
        /// </summary>
        [DisplayName("Name")]
        public String ListName { get; set; }

        public String ListUrl { get; set; }

        public String ListColumnId { get; set; }

        public int ListColumnUniqueId { get; set; }

        public String ListColumnName { get; set; }

        public String Flag { get; set; }

        public String Difference { get; set; }

        public String ParentWebUrl { get; set; }

        public String ImageUrl { get; set; }

        public bool IsSource { get; set; }
    }
    public class CompareListColumnComparer : IEqualityComparer<CompareListColumnViewModel>
    {
        public bool Equals(CompareListColumnViewModel x, CompareListColumnViewModel y)
        {
            // A shared reference, both null included, is equal, and a single null is not; strings
            // use ==, which is ordinal and case-sensitive.
            if (Object.ReferenceEquals(x, y)) return true;
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null)) return false;
            return x.ListUniqueId == y.ListUniqueId &&
            x.ListColumnUniqueId == y.ListColumnUniqueId &&
            x.ListName == y.ListName && x.ListColumnName == y.ListColumnName && x.ParentWebUrl == y.ParentWebUrl && x.ListColumnId == y.ListColumnId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;

        }

        public int GetHashCode(CompareListColumnViewModel product)
        {
            if (Object.ReferenceEquals(product, null)) return 0;

            // XOR of the column name and parent web URL hashes, each 0 when null, with the column
            // unique id; for example, id 5 with both strings null gives 5. JobId, Flag and
            // Difference are compared but not hashed, so rows differing only there collide and
            // Equals decides.
            int hashProductCode = product.ListColumnName == null ? 0 : product.ListColumnName.GetHashCode();
            int hashParentWebUrl = product.ParentWebUrl == null ? 0 : product.ParentWebUrl.GetHashCode();
            int hashProductLoadDate = product.ListColumnUniqueId.GetHashCode();

            return hashProductCode ^ hashParentWebUrl ^ hashProductLoadDate;
        }
    }
}
