/*
 * View row for one list template in a comparison, plus an equality comparer. The comparer checks
 * site identifiers, the server relative URL, the template's unique id and name, job, Flag and
 * Difference, but not Url or IsSource, so a source row and a target row can compare equal.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    public class CompareListTemplateViewModel
    {
        /// <summary>
        /// DisplayName attributes give these two URL properties their shown labels.
        /// </summary>
        [DisplayName("Url")]
        public String Url { get; set; }

        [DisplayName("Server Relative Url")]
        public String ServerRelativeUrl { get; set; }

        public String SiteId { get; set; }

        public int SiteUniqueId { get; set; }

        public int JobId { get; set; }

        public int ListTemplateUniqueId { get; set; }

        public String ListTemplateName { get; set; }

        public String Flag { get; set; }

        public String Difference { get; set; }

        public bool IsSource { get; set; }
    }
    public class CompareListTemplateComparer : IEqualityComparer<CompareListTemplateViewModel>
    {
        public bool Equals(CompareListTemplateViewModel x, CompareListTemplateViewModel y)
        {
            // The same reference, both null included, is equal; one null alone is not. Strings
            // compare with ==, ordinal and case-sensitive.
            if (Object.ReferenceEquals(x, y)) return true;
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null)) return false;
            return x.SiteUniqueId == y.SiteUniqueId &&
            x.ListTemplateUniqueId == y.ListTemplateUniqueId &&
            x.ListTemplateName == y.ListTemplateName && x.ServerRelativeUrl == y.ServerRelativeUrl && x.SiteId == y.SiteId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        public int GetHashCode(CompareListTemplateViewModel product)
        {
            if (Object.ReferenceEquals(product, null)) return 0;

            // XOR of the template name's hash (0 when null), the server relative URL's hash and
            // the template unique id; for example, a null name and id 6 give the URL's hash XOR 6.
            // SiteId, JobId, Flag and Difference are compared but not hashed.
            int hashProductCode = product.ListTemplateName == null ? 0 : product.ListTemplateName.GetHashCode();
            int hashParentWebUrl = product.ServerRelativeUrl.GetHashCode();
            int hashProductLoadDate = product.ListTemplateUniqueId.GetHashCode();

            return hashProductCode ^ hashParentWebUrl ^ hashProductLoadDate;
        }
    }
}
