/*
 * View row for one list permission in a comparison, plus an equality comparer. The comparer leaves
 * out ListId, ListUrl, ImageUrl and IsSource, so a source row and a target row that agree on the
 * remaining identity and result fields count as equal.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    public class CompareListPermissionViewModel
    {
        public int ListUniqueId { get; set; }

        public String ListId { get; set; }

        public int JobId { get; set; }

        /// <summary>
        /// Shown as "Name" through DisplayName.
        /// </summary>
        [DisplayName("Name")]
        public String ListName { get; set; }

        public String ListUrl { get; set; }

        public String ListPermissionId { get; set; }

        public int ListPermissionUniqueId { get; set; }

        public String ListPermissionName { get; set; }

        public String Flag { get; set; }

        public String Difference { get; set; }

        public String ParentWebUrl { get; set; }

        public String ImageUrl { get; set; }

        public bool IsSource { get; set; }
    }
    public class CompareListPermissionComparer : IEqualityComparer<CompareListPermissionViewModel>
    {
        public bool Equals(CompareListPermissionViewModel x, CompareListPermissionViewModel y)
        {
            // Identical references, both null included, are equal; a single null is not. String
            // fields match ordinally and case-sensitively via ==.
            if (Object.ReferenceEquals(x, y)) return true;
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null)) return false;
            return x.ListUniqueId == y.ListUniqueId &&
            x.ListPermissionUniqueId == y.ListPermissionUniqueId &&
            x.ListName == y.ListName && x.ListPermissionName == y.ListPermissionName && x.ParentWebUrl == y.ParentWebUrl && x.ListPermissionId == y.ListPermissionId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;

        }

        public int GetHashCode(CompareListPermissionViewModel product)
        {
            if (Object.ReferenceEquals(product, null)) return 0;

            // XOR of the permission name and parent web URL hashes, each 0 when null, with the
            // permission unique id; for example, id 2 with both strings null gives 2. JobId, Flag
            // and Difference only affect Equals, so rows differing just there share a hash and are
            // separated by Equals.
            int hashProductCode = product.ListPermissionName == null ? 0 : product.ListPermissionName.GetHashCode();
            int hashParentWebUrl = product.ParentWebUrl == null ? 0 : product.ParentWebUrl.GetHashCode();
            int hashProductLoadDate = product.ListPermissionUniqueId.GetHashCode();

            return hashProductCode ^ hashParentWebUrl ^ hashProductLoadDate;
        }
    }
}
