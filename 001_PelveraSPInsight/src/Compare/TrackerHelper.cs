using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// Helpers the trackers share while they fill the compare tables.
    /// </summary>
    internal static class TrackerHelper
    {
        /// <summary>
        /// Adds to sites the webs of baseSite's job that lie below it (their server relative URL
        /// starts with the base site's URL and '/'), read from the job's inventory, unless a site of
        /// that job and URL is already in the list. Only a ServerRelativeUrl scope has child sites.
        /// </summary>
        internal static void AddChildSites(CompareTargetSite baseSite, List<CompareSiteViewModel> sites, SPTreeNodeType scope)
        {
            if (scope != SPTreeNodeType.ServerRelativeUrl || baseSite.ServerRelativeUrl == null)
                return;
            string prefix = baseSite.ServerRelativeUrl.TrimEnd('/') + "/";
            using (SharePointContext context = new SharePointContext(new DBConnectionString().GetConnectionString()))
            {
                List<Web> children = context.Webs.AsNoTracking().Where(m => m.JobId == baseSite.jobId && m.ServerRelativeUrl.StartsWith(prefix)).ToList();
                foreach (Web child in children)
                {
                    if (sites.Exists(m => m.JobId == child.JobId && m.ServerRelativeUrl == child.ServerRelativeUrl))
                        continue;
                    sites.Add(new CompareSiteViewModel
                    {
                        Url = child.Url,
                        ServerRelativeUrl = child.ServerRelativeUrl,
                        Id = child.ID,
                        SiteUniqueId = child.uniqueId,
                        JobId = child.JobId
                    });
                }
            }
        }
    }
}
