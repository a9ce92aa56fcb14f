/*
 * View row for one site group in a comparison, plus an equality comparer. The comparer checks site
 * and group identifiers, URLs, job, Flag and Difference but not SiteId or IsSource, so a source
 * and a target row with matching values count as equal.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    public class CompareGroupViewModel
    {
        /// <summary>
        /// DisplayName attributes set the labels shown for these two URL properties.
        /// </summary>
        [DisplayName("Url")]
        public String Url { get; set; }

        [DisplayName("Server Relative Url")]
        public String ServerRelativeUrl { get; set; }

        public String SiteId { get; set; }

        public int SiteUniqueId { get; set; }

        public int JobId { get; set; }

        public String SiteGroupId { get; set; }

        public int SiteGroupUniqueId { get; set; }

        public String SiteGroupName { get; set; }

        public String Flag { get; set; }

        public String Difference { get; set; }

        public bool IsSource { get; set; }
    }
    public class CompareSiteGroupComparer : IEqualityComparer<CompareGroupViewModel>
    {
        public bool Equals(CompareGroupViewModel x, CompareGroupViewModel y)
        {
            // Identical references, both null included, are equal; one null alone is not. Strings
            // compare with == (ordinal, case-sensitive).
            if (Object.ReferenceEquals(x, y)) return true;
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null)) return false;
            return x.SiteUniqueId == y.SiteUniqueId &&
            x.ServerRelativeUrl == y.ServerRelativeUrl &&
            x.Url == y.Url && x.SiteGroupUniqueId == y.SiteGroupUniqueId &&
            x.SiteGroupName == y.SiteGroupName && x.SiteGroupId == y.SiteGroupId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        public int GetHashCode(CompareGroupViewModel product)
        {
            if (Object.ReferenceEquals(product, null)) return 0;

            // XOR of the group name's hash (0 when null), the server relative URL's hash and the
            // group unique id; for example, a null name and id 3 give the URL's hash XOR 3. Flag,
            // Difference and JobId are compared but not hashed.
            int hashProductCode = product.SiteGroupName == null ? 0 : product.SiteGroupName.GetHashCode();
            int hashParentWebUrl = product.ServerRelativeUrl.GetHashCode();
            int hashProductLoadDate = product.SiteGroupUniqueId.GetHashCode();

            return hashProductCode ^ hashParentWebUrl ^ hashProductLoadDate;
        }
    }
}
