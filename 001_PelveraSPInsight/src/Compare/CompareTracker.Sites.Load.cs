/*
 * Rebuilds the SourceSites and TargetSites tables of a SharePointContext so that sites from the
 * primary job can be compared with the same sites in other jobs. Load clears both tables first. It
 * groups the webs in compareDataModelWebs by a key: ServerRelativeUrl for different agents and ID
 * otherwise. For each key it writes one source row from the primary job and one target row per web
 * from the other jobs, with differences taken from WebViewModel.GetDifference. LoadSites adds rows
 * from view models without clearing, and takes each target's differences by position from
 * SiteCompareProperty.Compare. Both methods read nodeInfoList, _agentType, _settings[0] and the
 * connection string from the shared _compareTracker, and they save each row as soon as it is
 * added.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Rebuilds the comparison tables from the inventory held in compareDataModelWebs; the Sites argument is
            /// not read. Source sites come from the primary job (the nodeInfoList entry with IsPrimary) and
            /// target sites from every other job.
            /// </summary>
            public async Task Load(List<Web> Sites)
            {
                // One context serves the whole load and is disposed only after TrackChanges below
                // has run.
                using (SharePointContext context = new SharePointContext(this._compareTracker.DBConnectionString.GetConnectionString()))
                {
                    try
                    {
                        // Both tables are emptied on every call. The deletes stay pending until
                        // the first SaveChangesAsync or the SaveChanges in finally, so a run that
                        // fails before writing any row still commits empty tables.
                        context.SourceSites.RemoveRange(context.SourceSites);
                        context.TargetSites.RemoveRange(context.TargetSites);
                        // If no job is marked primary this is 0, so only webs whose JobId is 0 can
                        // be a source.
                        int primaryJobID = (from m in this._compareTracker.nodeInfoList
                                            where m.IsPrimary == true
                                            select m.JobId).FirstOrDefault();
                        List<Web> comparisionWeb = new List<Web>();
                        List<string> distinct = new List<string>();


                        // When compareDataModelWebs is null, no keys are gathered, the loop below
                        // never runs, and only the deletions are committed.
                        if (_compareTracker.compareDataModelWebs != null)
                        {
                            if (_compareTracker._agentType == AgentType.DifferentAgent)
                            {
                                distinct.AddRange((_compareTracker.compareDataModelWebs.Select(item => item.ServerRelativeUrl)).ToList());
                            }
                            else
                            {
                                distinct.AddRange((_compareTracker.compareDataModelWebs.Select(item => item.ID)).ToList());
                            }
                            // Only primary webs go into comparisionWeb, so index below points
                            // into this reduced list, not into compareDataModelWebs.
                            comparisionWeb.AddRange(_compareTracker.compareDataModelWebs.Where(m => m.JobId == primaryJobID));

                        }

                        // Collapses repeated keys. For example, three jobs that each have
                        // "/sites/a" add three entries to distinct, but the hash holds one key,
                        // and one pass writes one source and two targets. The default string
                        // comparer is case-sensitive, so "/sites/A" and "/sites/a" are separate
                        // keys.
                        var hash = new HashSet<string>(distinct);
                        distinct = null;

                        // Each pass handles every web that shares one key, across all jobs.
                        foreach (var id in hash)
                        {
                            // One source object per key; every target row for this key links to
                            // it.
                            CompareSourceSite source = new CompareSourceSite();
                            List<Web> siteComparisionWeb = new List<Web>();
                            int index = 0;
                            // The key gathered above for different agents is ServerRelativeUrl,
                            // and the lookups here match on it too.
                            if (_compareTracker._agentType == AgentType.DifferentAgent)
                                index = comparisionWeb.FindIndex(x => x.ServerRelativeUrl == id);
                            else
                                index = comparisionWeb.FindIndex(x => x.ID == id);
                            // This list holds the primary web and the target webs alike, because
                            // it is drawn from all of compareDataModelWebs.
                            if (_compareTracker._agentType == AgentType.DifferentAgent)
                                siteComparisionWeb.AddRange(_compareTracker.compareDataModelWebs.Where(x => x.ServerRelativeUrl == id).ToList());
                            else
                                siteComparisionWeb.AddRange(_compareTracker.compareDataModelWebs.Where(x => x.ID == id).ToList());
                            // The primary web is visited first, so its source row is saved before
                            // any target links to it.
                            foreach (var _web in siteComparisionWeb.OrderBy(w => w.JobId != primaryJobID))
                            {
                                // j counts nodeInfoList entries but is not read in this method.
                                int j = 0;
                                // A placeholder that is replaced from comparisionWeb whenever
                                // index is found; otherwise it is never compared.
                                Web sourceweb = new Web();
                                // Walks the job list to find the entry whose JobId matches this
                                // web, which says whether the web is a source or a target. Each
                                // matching entry produces its own row.
                                foreach (var dbSite in _compareTracker.nodeInfoList)
                                {
                                    // index is -1 when no primary web has the key; then no source
                                    // is recorded and no differences are computed for the pair.
                                    if (!index.Equals(-1))
                                    {
                                        sourceweb = comparisionWeb[index];
                                        // Only the primary web that FindIndex returned can become
                                        // the source. Any other primary web with the same key
                                        // fails the reference test and, being primary, gets no
                                        // target row either.
                                        if (object.ReferenceEquals(sourceweb, _web) && _web.JobId == dbSite.JobId && dbSite.IsPrimary == true)
                                        {
                                            source.Url = sourceweb.Url;
                                            source.SiteId = sourceweb.ID;
                                            source.ServerRelativeUrl = sourceweb.ServerRelativeUrl;
                                            source.SiteUniqueId = sourceweb.uniqueId;
                                            source.jobId = sourceweb.JobId;
                                            context.SourceSites.Add(source);
                                            // The source is saved at once so that later target
                                            // rows can refer to a stored source.
                                            await context.SaveChangesAsync();
                                        }
                                    }
                                    if (_web.JobId == dbSite.JobId)
                                    {
                                        ComparisonDetails comparison = new ComparisonDetails();
                                        comparison.Type = SPTreeNodeType.Sites;
                                        CompareTargetSite target = new CompareTargetSite();
                                        // Target rows come only from webs whose job entry is not
                                        // primary.
                                        if (dbSite.IsPrimary == false)
                                        {
                                            if (!index.Equals(-1))
                                            {
                                                // Both sides are wrapped in WebViewModel, and
                                                // GetDifference on the source view model yields the
                                                // list of differing items.
                                                WebViewModel sourceViewModel = new WebViewModel(sourceweb);
                                                WebViewModel targetViewmodel = new WebViewModel(_web);
                                                comparison.differences = (sourceViewModel.GetDifference(targetViewmodel));
                                            }
                                            target.Url = _web.Url;
                                            target.SiteId = _web.ID;
                                            target.ServerRelativeUrl = _web.ServerRelativeUrl;
                                            target.SiteUniqueId = _web.uniqueId;
                                            target.jobId = _web.JobId;
                                            comparison.UniqueId = _web.uniqueId;
                                            comparison.JobId = _web.JobId;
                                            // The target is linked only when source.uniqueId is
                                            // not 0. When no source was stored for this key,
                                            // source is still the instance created at the top of
                                            // the pass.
                                            if (source.uniqueId != 0)
                                            {
                                                target.SourceSite = source;
                                            }
                                            // Joins the differences with commas. For example,
                                            // ["Title","Language"] builds "Title,Language,", and
                                            // Substring drops the trailing comma to give
                                            // "Title,Language". A null or empty list leaves
                                            // Difference unset.
                                            string output = "";
                                            if (comparison.differences != null)
                                            {
                                                foreach (var item in comparison.differences)
                                                {
                                                    output += item + ",";
                                                }
                                            }
                                            if (output != "")
                                            {
                                                string result = output.Substring(0, output.Length - 1);
                                                target.Difference = result;
                                            }
                                            // Flag takes one of three states: "Different" when
                                            // there is at least one difference, "Same" for an
                                            // empty list, and unset when differences is null, as
                                            // happens when index is -1.
                                            if (comparison.differences != null)
                                            {
                                                if (comparison.differences.Count > 0)
                                                {
                                                    target.Flag = "Different";
                                                }
                                                else
                                                {
                                                    target.Flag = "Same";
                                                }
                                            }
                                            context.TargetSites.Add(target);
                                            await context.SaveChangesAsync();
                                        }
                                    }
                                    j++;
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // The exception is logged and not rethrown, so rows saved before the
                        // failure stay in the tables.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                    }
                    finally
                    {
                        // Runs even after a failure: it commits any pending changes and registers
                        // the Sites node in dictionarynodes.
                        context.SaveChanges();
                        _compareTracker.dictionarynodes.Add(SPTreeNodeType.Sites, "Sites");
                    }

                    // Placed after the try, so change tracking starts whenever the scope is
                    // ServerRelativeUrl, even if the load failed.
                    if (_compareTracker._settings[0].Scope == (int)SPTreeNodeType.ServerRelativeUrl)
                    {
                        TrackChanges();
                    }
                }
            }

            /// <summary>
            /// Adds source and target rows for the given view models without clearing the tables
            /// first. It takes each target's differences by position from
            /// SiteCompareProperty.Compare, not from per-site view models.
            /// </summary>
            internal async Task LoadSites(List<CompareSiteViewModel> sitesViewModel)
            {
                // The try wraps the context as well, so a failure while opening it is logged too.
                // There is no final SaveChanges here; each row is saved as it is added.
                try
                {
                    using (SharePointContext context = new SharePointContext(this._compareTracker.DBConnectionString.GetConnectionString()))
                    {
                        var sourceTargetComparer = new CompareSiteComparer();
                        List<CompareTargetSite> dbTargetSites = context.TargetSites.ToList();
                        // Takes the target rows whose stored source belongs to jobPair.jobId,
                        // loading SourceSite with them. It then removes any row that
                        // CompareSiteComparer matches against the full table read just above.
                        List<CompareTargetSite> targetSites = context.TargetSites.Include(x => x.SourceSite).Where(x => x.SourceSite.jobId == _compareTracker.jobPair.jobId).ToList().Except(dbTargetSites, sourceTargetComparer).Cast<CompareTargetSite>().ToList();

                        // Keeps view models whose ServerRelativeUrl is not among the Urls of
                        // stored sources for the primary job. The inner query on
                        // context.SourceSites is evaluated for each entry of sitesViewModel.
                        List<CompareSiteViewModel> viewEntityCollectionClone = sitesViewModel.Where(m => !(from c in context.SourceSites where c.jobId == _compareTracker.jobPair.primaryJobID select c.Url).Contains(m.ServerRelativeUrl)).ToList();
                        // Appends view models that no row in targetSites matches by
                        // ServerRelativeUrl. An entry that passes both filters is in the list
                        // twice.
                        viewEntityCollectionClone.AddRange(sitesViewModel.Where(t => targetSites.Where(item => item.ServerRelativeUrl.Equals(t.ServerRelativeUrl)).Count() == 0));

                        // For the ServerRelativeUrl scope, the stored target row for the base web
                        // in this job pair is handed with the working list to
                        // TrackerHelper.AddChildSites.
                        if (_compareTracker._settings[0].Scope == (int)SPTreeNodeType.ServerRelativeUrl)
                        {
                            var baseSite = context.TargetSites.FirstOrDefault(m => m.ServerRelativeUrl == _compareTracker.baseWeb.ServerRelativeUrl && m.jobId == _compareTracker.jobPair.jobId);

                            if (baseSite != null)
                            {
                                TrackerHelper.AddChildSites(baseSite, viewEntityCollectionClone, SPTreeNodeType.ServerRelativeUrl);
                            }
                        }

                        // The compare property is built from the connection string and the first
                        // settings entry only.
                        SiteCompareProperty compareProperty = new SiteCompareProperty(_compareTracker.DBConnectionString, _compareTracker._settings[0]);
                        AgentType agentType = _compareTracker._agentType;
                        // comparisions is indexed by j further down, so its order is assumed to
                        // line up with the nodeInfoList entries.
                        List<ComparisonDetails> comparisions = compareProperty.Compare(viewEntityCollectionClone, agentType);

                        // Same filter as above, taken as distinct keys: ServerRelativeUrl for
                        // different agents and Id otherwise, the values the lookups below match.
                        var hash = new HashSet<string>((from m in sitesViewModel where !(from c in context.SourceSites where c.jobId == _compareTracker.jobPair.primaryJobID select c.Url).Contains(m.ServerRelativeUrl) select _compareTracker._agentType == AgentType.DifferentAgent ? m.ServerRelativeUrl : m.Id));
                        // The keys come from sitesViewModel, so the FindIndex lookups below search
                        // the same list with the same field and find an entry.
                        foreach (var site in hash)
                        {
                            CompareSourceSite source = new CompareSourceSite();
                            List<CompareSiteViewModel> siteComparisonSites = new List<CompareSiteViewModel>();
                            int index = 0;
                            // index points into the full sitesViewModel, not into a list of
                            // primary entries as in Load. The entry found is the first with the
                            // key, whatever its job.
                            if (_compareTracker._agentType == AgentType.DifferentAgent)
                                index = sitesViewModel.FindIndex(x => x.ServerRelativeUrl == site);
                            else
                                index = sitesViewModel.FindIndex(x => x.Id == site);
                            // Unlike Load, this list is not reordered. A target that comes before
                            // its source in viewEntityCollectionClone is handled while source is
                            // still the instance created for this key.
                            if (_compareTracker._agentType == AgentType.DifferentAgent)
                                siteComparisonSites.AddRange(viewEntityCollectionClone.Where(x => x.ServerRelativeUrl == site).ToList());
                            else
                                siteComparisonSites.AddRange(viewEntityCollectionClone.Where(x => x.Id == site).ToList());
                            foreach (var _web in siteComparisonSites)
                            {
                                int j = 0;
                                // A placeholder that is overwritten from sitesViewModel on each
                                // pass of the inner loop.
                                CompareSiteViewModel sourceweb = new CompareSiteViewModel();

                                foreach (var dbSite in _compareTracker.nodeInfoList)
                                {
                                    {
                                        // continue also skips j++ and the target block, so a key
                                        // with no index would write no rows at all.
                                        if (index.Equals(-1))
                                        {
                                            continue;
                                        }
                                        sourceweb = sitesViewModel[index];
                                        // A source row is written only when the first
                                        // sitesViewModel entry with the key is this very object
                                        // and its job entry is primary.
                                        if (object.ReferenceEquals(sourceweb, _web) && _web.JobId == dbSite.JobId && dbSite.IsPrimary == true)
                                        {
                                            // A new instance is created for each source that is
                                            // saved, and targets processed afterwards link to it.
                                            source = new CompareSourceSite();
                                            source.Url = sourceweb.Url;
                                            source.SiteId = sourceweb.Id;
                                            source.ServerRelativeUrl = sourceweb.ServerRelativeUrl;
                                            source.SiteUniqueId = sourceweb.SiteUniqueId;
                                            source.jobId = sourceweb.JobId;
                                            context.SourceSites.Add(source);
                                            await context.SaveChangesAsync();
                                        }
                                    }
                                    if (_web.JobId == dbSite.JobId)
                                    {
                                        // j is the position of dbSite in nodeInfoList, which assumes
                                        // comparisions has at least as many entries as nodeInfoList; fewer
                                        // throws and ends up in the catch.
                                        ComparisonDetails comparison = comparisions[j];
                                        CompareTargetSite target = new CompareTargetSite();

                                        // Only entries whose job entry is not primary become
                                        // target rows. Unlike Load, UniqueId and JobId are not
                                        // copied onto comparison here.
                                        if (dbSite.IsPrimary == false)
                                        {
                                            target.Url = _web.Url;
                                            target.SiteId = _web.Id;
                                            target.ServerRelativeUrl = _web.ServerRelativeUrl;
                                            target.SiteUniqueId = _web.SiteUniqueId;
                                            target.jobId = _web.JobId;
                                            // The target is linked only when the current source
                                            // has a uniqueId other than 0.
                                            if (source.uniqueId != 0)
                                            {
                                                target.SourceSite = source;
                                            }
                                            // The differences are joined exactly as in Load:
                                            // "Title,Language," is trimmed to "Title,Language",
                                            // and null or empty differences leave Difference
                                            // unset.
                                            string output = "";
                                            if (comparison.differences != null)
                                            {
                                                foreach (var item in comparison.differences)
                                                {
                                                    output += item + ",";
                                                }
                                            }
                                            if (output != "")
                                            {
                                                string result = output.Substring(0, output.Length - 1);
                                                target.Difference = result;
                                            }
                                            // A null differences list leaves Flag unset; an empty
                                            // list gives "Same" and a non-empty one gives
                                            // "Different".
                                            if (comparison.differences != null)
                                            {
                                                if (comparison.differences.Count > 0)
                                                {
                                                    target.Flag = "Different";
                                                }
                                                else
                                                {
                                                    target.Flag = "Same";
                                                }
                                            }
                                            context.TargetSites.Add(target);
                                            await context.SaveChangesAsync();
                                        }
                                    }
                                    j++;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure, including an index past the end of comparisions, is logged and
                    // swallowed. Rows saved before it remain.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "LoadSites", ex);
                }
            }
        }
    }
}
