using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// Works out, job by job, which site properties differ from the primary job's sites.
    /// </summary>
    internal class SiteCompareProperty
    {
        private readonly DBConnectionString _connection;
        private readonly InventorySettings _primary;

        public SiteCompareProperty(DBConnectionString connection, InventorySettings primary)
        {
            _connection = connection;
            _primary = primary;
        }

        /// <summary>
        /// One entry per job of the given sites, in ascending job id (the order of the compare's
        /// jobs). A job's differences are the names of the properties in which any of its sites
        /// differs from the primary job's site of the same key: the server relative URL with
        /// different agents, the site id otherwise. The primary job's entry has no differences.
        /// </summary>
        public List<ComparisonDetails> Compare(List<CompareSiteViewModel> sites, AgentType agentType)
        {
            List<ComparisonDetails> comparisons = new List<ComparisonDetails>();
            using (SharePointContext context = new SharePointContext(_connection.GetConnectionString()))
            {
                List<int> uniqueIds = sites.Select(m => m.SiteUniqueId).Distinct().ToList();
                Dictionary<int, Web> webs = context.Webs.AsNoTracking().Where(m => uniqueIds.Contains(m.uniqueId)).ToList().ToDictionary(m => m.uniqueId);
                List<CompareSiteViewModel> primarySites = sites.Where(m => m.JobId == _primary.UniqueId).ToList();
                foreach (int jobId in sites.Select(m => m.JobId).Distinct().OrderBy(m => m))
                {
                    ComparisonDetails comparison = new ComparisonDetails();
                    comparison.Type = SPTreeNodeType.Sites;
                    comparison.JobId = jobId;
                    comparison.differences = new List<string>();
                    if (jobId != _primary.UniqueId)
                    {
                        foreach (CompareSiteViewModel site in sites.Where(m => m.JobId == jobId))
                        {
                            CompareSiteViewModel primarySite = agentType == AgentType.DifferentAgent
                                ? primarySites.Find(m => m.ServerRelativeUrl == site.ServerRelativeUrl)
                                : primarySites.Find(m => m.Id == site.Id);
                            Web sourceWeb, targetWeb;
                            if (primarySite == null || !webs.TryGetValue(primarySite.SiteUniqueId, out sourceWeb) || !webs.TryGetValue(site.SiteUniqueId, out targetWeb))
                                continue;
                            foreach (string difference in new WebViewModel(sourceWeb).GetDifference(new WebViewModel(targetWeb)))
                            {
                                if (!comparison.differences.Contains(difference))
                                    comparison.differences.Add(difference);
                            }
                        }
                    }
                    comparisons.Add(comparison);
                }
            }
            return comparisons;
        }
    }
}
