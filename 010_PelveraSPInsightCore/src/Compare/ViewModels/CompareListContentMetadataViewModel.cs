/*
 * View row for one piece of list content metadata in a comparison, plus an equality comparer. The
 * comparer ignores ListId, ListUrl, ImageUrl, ContentType and IsSource, so a source row and a
 * target row that agree on the rest count as equal even when their ContentType differs.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    public class CompareListContentMetadataViewModel
    {
        public int ListUniqueId { get; set; }

        public String ListId { get; set; }

        public int JobId { get; set; }

        /// <summary>
        /// DisplayName gives this property the label "Name".
        /// </summary>
        [DisplayName("Name")]
        public String ListName { get; set; }

        public String ListUrl { get; set; }

        public String ListContentMetadataId { get; set; }

        public int ListContentMetadataUniqueId { get; set; }

        public String ListContentMetadataName { get; set; }

        public String Flag { get; set; }

        public String Difference { get; set; }

        public String ParentWebUrl { get; set; }

        public String ImageUrl { get; set; }

        public String ContentType { get; set; }

        public bool IsSource { get; set; }
    }
    public class CompareListContentMetadataComparer : IEqualityComparer<CompareListContentMetadataViewModel>
    {
        public bool Equals(CompareListContentMetadataViewModel x, CompareListContentMetadataViewModel y)
        {
            // Identical references, both null included, match and one null alone does not; string
            // fields compare ordinally and case-sensitively via ==.
            if (Object.ReferenceEquals(x, y)) return true;
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null)) return false;
            return x.ListUniqueId == y.ListUniqueId &&
            x.ListContentMetadataUniqueId == y.ListContentMetadataUniqueId &&
            x.ListName == y.ListName && x.ListContentMetadataName == y.ListContentMetadataName && x.ParentWebUrl == y.ParentWebUrl && x.ListContentMetadataId == y.ListContentMetadataId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;

        }

        public int GetHashCode(CompareListContentMetadataViewModel product)
        {
            if (Object.ReferenceEquals(product, null)) return 0;

            // XOR of the metadata name and parent web URL hashes, each 0 when null, with the
            // metadata unique id; for example, id 12 with both strings null hashes to 12. JobId,
            // Flag and Difference take part only in Equals, so rows differing only there share a
            // hash.
            int hashProductCode = product.ListContentMetadataName == null ? 0 : product.ListContentMetadataName.GetHashCode();
            int hashParentWebUrl = product.ParentWebUrl == null ? 0 : product.ParentWebUrl.GetHashCode();
            int hashProductLoadDate = product.ListContentMetadataUniqueId.GetHashCode();

            return hashProductCode ^ hashParentWebUrl ^ hashProductLoadDate;
        }
    }
}
