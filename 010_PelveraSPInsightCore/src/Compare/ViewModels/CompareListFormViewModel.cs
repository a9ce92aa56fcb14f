/*
 * View row for one list form in a comparison, plus an equality comparer. Forms are told apart by
 * their URL rather than a name; the comparer ignores ListId, ListUrl, ImageUrl and IsSource, so a
 * source row and a target row with matching remaining values count as equal.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    public class CompareListFormViewModel
    {
        public int ListUniqueId { get; set; }

        public String ListId { get; set; }

        public int JobId { get; set; }

        /// <summary>
        /// DisplayName labels this property "Name".
        /// </summary>
        [DisplayName("Name")]
        public String ListName { get; set; }

        public String ListUrl { get; set; }

        public String ListFormId { get; set; }

        public int ListFormUniqueId { get; set; }

        public String ListFormUrl { get; set; }

        public String Flag { get; set; }

        public String Difference { get; set; }

        public String ParentWebUrl { get; set; }

        public String ImageUrl { get; set; }

        public bool IsSource { get; set; }
    }
    public class CompareListFormComparer : IEqualityComparer<CompareListFormViewModel>
    {
        public bool Equals(CompareListFormViewModel x, CompareListFormViewModel y)
        {
            // A shared reference, both null included, is equal, and one null alone is not; strings
            // compare with == (ordinal, case-sensitive).
            if (Object.ReferenceEquals(x, y)) return true;
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null)) return false;
            return x.ListUniqueId == y.ListUniqueId &&
            x.ListFormUniqueId == y.ListFormUniqueId &&
            x.ListName == y.ListName && x.ListFormUrl == y.ListFormUrl && x.ParentWebUrl == y.ParentWebUrl && x.ListFormId == y.ListFormId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;

        }

        public int GetHashCode(CompareListFormViewModel product)
        {
            if (Object.ReferenceEquals(product, null)) return 0;

            // XOR of the form URL and parent web URL hashes, each 0 when null, with the form
            // unique id; for example, id 9 with both URLs null hashes to 9. JobId, Flag and
            // Difference are compared but not hashed.
            int hashProductCode = product.ListFormUrl == null ? 0 : product.ListFormUrl.GetHashCode();
            int hashParentWebUrl = product.ParentWebUrl == null ? 0 : product.ParentWebUrl.GetHashCode();
            int hashProductLoadDate = product.ListFormUniqueId.GetHashCode();

            return hashProductCode ^ hashParentWebUrl ^ hashProductLoadDate;
        }
    }
}
