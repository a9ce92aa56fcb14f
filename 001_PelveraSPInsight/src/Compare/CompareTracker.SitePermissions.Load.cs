/*
 * Fills the comparison database with site permissions, pairing the webs in compareDataModelWebs
 * across jobs by one key: ServerRelativeUrl for DifferentAgent, ID otherwise. For each group of
 * webs that share a key, it collects the permission keys of every web in the group. Each
 * permission found on the primary job's web becomes a source row, and each one found on another
 * job's web becomes a target row. A target row links to its source row and stores a comma-joined
 * difference list and a Same/Different flag. A web whose first permission is Inherited is read
 * through its unique-ancestor web in the same job.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SitePermissionLoader : ITracker, IDisposable
        {
            /// <summary>
            /// Rebuilds the source and target site-permission tables from the webs in compareDataModelWebs. Because
            /// it is async void, callers cannot await it or catch its exceptions; failures are only
            /// logged, and dictionarynodes gets the entry whether or not the load succeeded.
            /// </summary>
            private async void LoadSitePermissions()
            {

                // The context is disposed only after the finally block has run its own
                // SaveChanges.
                using (SharePointContext context = new SharePointContext(ownerTracker.DBConnectionString.GetConnectionString()))
                {
                    try
                    {
                        // Clearing both tables is only queued here. It reaches the database with
                        // the first SaveChangesAsync below or, if no row is ever added, with the
                        // SaveChanges in finally, even when an exception is thrown.
                        context.SourceSitePermissions.RemoveRange(context.SourceSitePermissions);
                        context.TargetSitePermissions.RemoveRange(context.TargetSitePermissions);
                        // The primary job is the source. If no entry in nodeInfoList is primary, this
                        // yields 0, and only webs with JobId 0 count as source webs.
                        int primaryJobID = ownerTracker.nodeInfoList.Where(m => m.IsPrimary == true).Select(m => m.JobId).FirstOrDefault();
                        var webs = new List<Web>();
                        List<string> webIDs = new List<string>();
                        if (ownerTracker.compareDataModelWebs != null)
                        {
                            // The key chosen here must match the one used in every lookup below;
                            // webs from different jobs end up in one group only when they share
                            // this key.
                            if (ownerTracker._agentType == AgentType.DifferentAgent) { webIDs.AddRange(ownerTracker.compareDataModelWebs.Select(item => item.ServerRelativeUrl).ToList()); }
                            else { webIDs.AddRange(ownerTracker.compareDataModelWebs.Select(item => item.ID).ToList()); }
                            // webs holds only primary-job webs, and primaryWebIndex later indexes
                            // this list, not compareDataModelWebs.
                            webs.AddRange(ownerTracker.compareDataModelWebs.Where(item => item.JobId == primaryJobID));
                        }
                        // Duplicate keys collapse, so each group is handled once; a URL present in
                        // both the source and the target job yields one identifier.
                        HashSet<string> webIds = new HashSet<string>(webIDs);
                        webIDs = null;
                        foreach (var identifier in webIds)
                        {
                            var Webs = new List<Web>();
                            Int32 primaryWebIndex = 0;
                            if (ownerTracker._agentType == AgentType.DifferentAgent)
                            {
                                // This is -1 when the group has no primary-job web; no source row
                                // or difference is produced then, but target rows can still be
                                // written with no Flag.
                                primaryWebIndex = webs.FindIndex(m => m.ServerRelativeUrl == identifier);
                            }
                            else
                            {
                                primaryWebIndex = webs.FindIndex(m => m.ID == identifier);
                            }
                            if (ownerTracker._agentType == AgentType.DifferentAgent)
                            {
                                // Webs gathers the group's webs from every job, in
                                // compareDataModelWebs order, which decides which web is Webs[0]
                                // below.
                                Webs.AddRange(ownerTracker.compareDataModelWebs.Where(item => item.ServerRelativeUrl == identifier).ToList());
                            }
                            else
                            {
                                Webs.AddRange(ownerTracker.compareDataModelWebs.Where(item => item.ID == identifier).ToList());
                            }
                            foreach (var webs1 in Webs)
                            {
                                var webID = webs1;
                                // Only nodeInfoList entries of this web's own job pass, so a web
                                // whose JobId has no entry contributes nothing.
                                foreach (var statistics in ownerTracker.nodeInfoList)
                                {
                                    if (webID.JobId != statistics.JobId)
                                    {
                                        continue;
                                    }
                                    // The list becomes the union of permission keys over the whole
                                    // group; for example, Owners and Members on the source plus
                                    // Members and Visitors on the target give Owners, Members,
                                    // Visitors.
                                    List<string> sitePermissionUniqueIDs = new List<string>();
                                    if (webID.SitePermissions != null)
                                    {
                                        foreach (var web in Webs.Where(w => w.SitePermissions != null))
                                        {
                                            // The Inherited test and the ancestor ID come from
                                            // webID's first permission, not from the web being
                                            // iterated, and the ancestor is searched only within
                                            // webID's job.
                                            var typeTemp = webID.SitePermissions.FirstOrDefault().Type;
                                            var tempUniqueASncestorId = webID.SitePermissions.FirstOrDefault().UniqueAncestor;
                                            var tempJobId = webID.JobId;
                                            Web uniprimaryWeb;
                                            if (typeTemp == "Inherited")
                                            {
                                                uniprimaryWeb = ownerTracker.compareDataModelWebs.Where(item => item.uniqueId.ToString() == tempUniqueASncestorId && item.JobId == tempJobId).FirstOrDefault();
                                            }
                                            else
                                            {
                                                uniprimaryWeb = web;
                                            }
                                            // Permission keys follow the same agent rule as web
                                            // keys: Name for DifferentAgent, the Id as text
                                            // otherwise.
                                            if (ownerTracker._agentType == AgentType.DifferentAgent) { sitePermissionUniqueIDs.AddRange(uniprimaryWeb.SitePermissions.Select(item => item.Name).ToList()); }
                                            else { sitePermissionUniqueIDs.AddRange(uniprimaryWeb.SitePermissions.Select(item => item.Id.ToString()).ToList()); }
                                        }
                                    }
                                    // Set semantics drop keys found on several webs, so each
                                    // permission is written at most once per pass.
                                    HashSet<string> sitePermissionUniqueIdTemp = new HashSet<string>(sitePermissionUniqueIDs);
                                    sitePermissionUniqueIDs = null;
                                    foreach (var identifer in sitePermissionUniqueIdTemp)
                                    {
                                        // Only the group's first web drives writing, so rows for a
                                        // group are produced from Webs[0]'s pass alone and not
                                        // repeated for its other webs.
                                        if (webID != Webs[0])
                                        {
                                            continue;
                                        }
                                        // insert and sssw are fresh for each permission key; the
                                        // primary-job pass fills them, and the later target passes
                                        // for the same key read them.
                                        Pelvera.SPInsight.Core.Compare.DataModels.CompareSourceSitePermission insert = new Pelvera.SPInsight.Core.Compare.DataModels.CompareSourceSitePermission();
                                        Pelvera.SPInsight.Core.Models.DataModels.SitePermission sssw = new Pelvera.SPInsight.Core.Models.DataModels.SitePermission();
                                        // Ordering by a bool puts false first, so primary-job webs
                                        // come before the others, and OrderBy keeps the rest in
                                        // their original order; this makes the source row and sssw
                                        // ready before any target is compared.
                                        foreach (var targetWeb in Webs.OrderBy(w => w.JobId != primaryJobID))
                                        {
                                            var typeTemp1 = targetWeb.SitePermissions?.FirstOrDefault().Type;
                                            var tempUniqueASncestorId1 = targetWeb.SitePermissions?.FirstOrDefault().UniqueAncestor;
                                            var jobId = webID.JobId;
                                            Web primaryWeb;
                                            // An inherited target web is resolved to its ancestor,
                                            // searched in Webs[0]'s job through jobId.
                                            if (typeTemp1 == "Inherited")
                                            {
                                                primaryWeb = ownerTracker.compareDataModelWebs.Where(item => item.uniqueId.ToString() == tempUniqueASncestorId1 && item.JobId == jobId).FirstOrDefault();
                                            }
                                            else
                                            {
                                                primaryWeb = targetWeb;
                                            }
                                            // The inner loop over nodeInfoList only selects the job entry
                                            // that matches primaryWeb. This assumes each JobId
                                            // appears once in nodeInfoList; a duplicate would write
                                            // duplicate rows.
                                            foreach (var dataStatistics in ownerTracker.nodeInfoList)
                                            {
                                                if (dataStatistics.JobId != primaryWeb.JobId)
                                                {
                                                    continue;
                                                }
                                                // A source row is written only during the primary
                                                // job's pass and only when the group contains a
                                                // primary-job web.
                                                if (dataStatistics.IsPrimary && primaryWebIndex != -1)
                                                {
                                                    // These read the group's primary-job web from webs,
                                                    // which can differ from targetWeb, so the source
                                                    // always comes from that primary web or its
                                                    // ancestor.
                                                    var type = webs[primaryWebIndex].SitePermissions?.FirstOrDefault().Type;
                                                    var uniqueAncetorweb = webs[primaryWebIndex].SitePermissions?.FirstOrDefault().UniqueAncestor;
                                                    var primaryjobId = webs[primaryWebIndex].JobId;
                                                    Web so;
                                                    if (type == "Inherited")
                                                    {
                                                        so = ownerTracker.compareDataModelWebs.Where(item => item.uniqueId.ToString() == uniqueAncetorweb && item.JobId == primaryjobId).FirstOrDefault();
                                                    }
                                                    else
                                                    {
                                                        so = webs[primaryWebIndex];
                                                    }
                                                    // The index is used only as a found/not-found test;
                                                    // -1 comes from a missing key or, through the ??
                                                    // fallback, from a web with no permission list.
                                                    Int32 permisionintegerIndex = 0;
                                                    if (ownerTracker._agentType == AgentType.DifferentAgent)
                                                    {
                                                        // When the key is absent this sets sssw to null,
                                                        // which later stops the difference calculation for
                                                        // every target of this key.
                                                        sssw = so.SitePermissions?.Where(m => m.Name == identifer).FirstOrDefault();
                                                    }
                                                    else
                                                    {
                                                        sssw = so.SitePermissions?.Where(m => m.Id.ToString() == identifer).FirstOrDefault();
                                                    }
                                                    if (ownerTracker._agentType == AgentType.DifferentAgent)
                                                    {
                                                        permisionintegerIndex = so.SitePermissions?.FindIndex(m => m.Name == identifer) ?? -1;
                                                    }
                                                    else
                                                    {
                                                        permisionintegerIndex = so.SitePermissions?.FindIndex(m => m.Id.ToString() == identifer) ?? -1;
                                                    }
                                                    if (!permisionintegerIndex.Equals(-1))
                                                    {
                                                        // Location fields come from the primary web itself
                                                        // even when its permissions were read from its
                                                        // ancestor.
                                                        insert.Url = webs[primaryWebIndex].Url;
                                                        insert.SiteId = webs[primaryWebIndex].ID;
                                                        insert.ServerRelativeUrl = webs[primaryWebIndex].ServerRelativeUrl;
                                                        insert.SiteUniqueId = webs[primaryWebIndex].uniqueId;
                                                        insert.jobId = webs[primaryWebIndex].JobId;
                                                        insert.SitePermissionId = sssw.Id.ToString();
                                                        insert.SitePermissionUniqueId = sssw.uniqueId;
                                                        insert.SitePermissionName = sssw.Name;
                                                        context.SourceSitePermissions.Add(insert);
                                                        // Each row is saved as soon as it is added, so rows
                                                        // written before a failure stay stored.
                                                        await context.SaveChangesAsync();
                                                    }
                                                }
                                                // A fresh ComparisonDetails is made on each pass, so
                                                // differences never carry over between target webs.
                                                ComparisonDetails comparisonDetails = new ComparisonDetails();
                                                comparisonDetails.Type = SPTreeNodeType.SitePermission;
                                                Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetSitePermission target = new Pelvera.SPInsight.Core.Compare.DataModels.CompareTargetSitePermission();
                                                Pelvera.SPInsight.Core.Models.DataModels.SitePermission targetPermission = new Pelvera.SPInsight.Core.Models.DataModels.SitePermission();
                                                // The primary job never gets a target row; its pass
                                                // only writes the source.
                                                if (dataStatistics.IsPrimary)
                                                {
                                                    continue;
                                                }
                                                if (ownerTracker._agentType == AgentType.DifferentAgent)
                                                {
                                                    // The target permission is looked up on primaryWeb,
                                                    // which is the ancestor when the target web
                                                    // inherits.
                                                    targetPermission = primaryWeb.SitePermissions?.Where(m => m.Name == identifer).FirstOrDefault();
                                                }
                                                else
                                                {
                                                    targetPermission = primaryWeb.SitePermissions?.Where(m => m.Id.ToString() == identifer).FirstOrDefault();
                                                }
                                                // Without a source permission, differences stays
                                                // null, so neither Difference nor Flag is set on the
                                                // target row below.
                                                if (!primaryWebIndex.Equals(-1) && sssw != null)
                                                {
                                                    SitePermissionViewModel sourceViewModel = new SitePermissionViewModel(sssw);
                                                    // GetDifference compares the source view model
                                                    // against the target one; a count of zero later
                                                    // becomes the flag Same.
                                                    SitePermissionViewModel targetViewModel = new SitePermissionViewModel(targetPermission);
                                                    comparisonDetails.differences = sourceViewModel.GetDifference(targetViewModel);
                                                }
                                                // No target row is written for a key the target web
                                                // lacks; a key missing only from the source still
                                                // gets a row, with no flag.
                                                if (targetPermission == null)
                                                {
                                                    continue;
                                                }
                                                // The target row records targetWeb's own location,
                                                // not its ancestor's.
                                                target.Url = targetWeb.Url;
                                                target.SiteId = targetWeb.ID;
                                                target.ServerRelativeUrl = targetWeb.ServerRelativeUrl;
                                                target.SiteUniqueId = targetWeb.uniqueId;
                                                target.jobId = targetWeb.JobId;
                                                target.SitePermissionId = targetPermission.Id.ToString();
                                                target.SitePermissionUniqueId = targetPermission.uniqueId;
                                                target.SitePermissionName = targetPermission.Name;
                                                comparisonDetails.UniqueId = targetWeb.uniqueId;
                                                comparisonDetails.JobId = targetWeb.JobId;
                                                // A link is made only when insert.uniqueId is
                                                // nonzero; when no source row was added for this
                                                // key, insert is the untouched object from the
                                                // identifier loop.
                                                if (insert.uniqueId != 0)
                                                {
                                                    target.SourceSitePermission = insert;
                                                }
                                                // The differences are joined with a trailing comma
                                                // that is then trimmed; for example, Name and
                                                // Description give "Name,Description," and then
                                                // "Name,Description".
                                                string difference = "";
                                                if (comparisonDetails.differences != null)
                                                {
                                                    foreach (var value in comparisonDetails.differences)
                                                    {
                                                        difference = difference + value + ",";
                                                    }
                                                }
                                                // An empty list leaves Difference unset rather than
                                                // storing an empty string.
                                                if (difference != "")
                                                {
                                                    target.Difference = difference.Substring(0, difference.Length - 1);
                                                }
                                                // Flag stays unset when no source existed to compare
                                                // against, Different when any difference is listed,
                                                // and Same when the list is empty.
                                                if (comparisonDetails.differences != null)
                                                {
                                                    if (comparisonDetails.differences.Count > 0)
                                                    {
                                                        target.Flag = "Different";
                                                    }
                                                    else
                                                    {
                                                        target.Flag = "Same";
                                                    }
                                                }
                                                // The target row is saved right away, like the
                                                // source rows, so the tables fill one row per
                                                // database round trip.
                                                context.TargetSitePermissions.Add(target);
                                                await context.SaveChangesAsync();
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception exception)
                    {
                        // Any exception ends the whole load at once; rows already saved and the
                        // queued clearing still take effect through the finally block.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", exception);
                    }
                    finally
                    {
                        // This commits whatever is still pending, such as the queued clearing when
                        // no row was added or a row added just before an exception.
                        context.SaveChanges();
                        ownerTracker.dictionarynodes.Add(SPTreeNodeType.SitePermission, "Site Permissions");
                    }
                }
            }
        }
    }
}
