using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Compare.DataModels;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// Matches stored target site rows on the same fields as the view rows.
    /// </summary>
    public partial class CompareSiteComparer : IEqualityComparer<CompareTargetSite>
    {
        public bool Equals(CompareTargetSite x, CompareTargetSite y)
        {
            if (Object.ReferenceEquals(x, y)) return true;
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;
            return x.SiteUniqueId == y.SiteUniqueId && x.ServerRelativeUrl == y.ServerRelativeUrl && x.Url == y.Url && x.SiteId == y.SiteId && x.jobId == y.jobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        public int GetHashCode(CompareTargetSite site)
        {
            if (Object.ReferenceEquals(site, null)) return 0;
            int hashUrl = site.Url == null ? 0 : site.Url.GetHashCode();
            int hashServerRelativeUrl = site.ServerRelativeUrl == null ? 0 : site.ServerRelativeUrl.GetHashCode();
            return hashUrl ^ hashServerRelativeUrl ^ site.SiteUniqueId.GetHashCode();
        }
    }
}
