/*
 * Compares the site features of each child web in a SharePointContext against the matching web
 * found by URL or ID, then loads the non-primary tree for scan jobs 2 through 7 and starts change
 * tracking on the owning CompareTracker. The constructor stores that tracker, and Load reads its
 * Context, resolves feature names through its GetFeatureName, requests web nodes through its
 * GetWebNode and ends by awaiting its TrackChanges. The only state kept between calls is the
 * tracker reference, so Load needs a tracker whose Context is a SharePointContext. Within Load,
 * the feature walk runs over every child web before any job tree is loaded, and TrackChanges runs
 * last.
 */
using System.Linq;
using System;
using System.Data;
using System.Collections.Generic;
using System.Web;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteFeatureTracker : ITracker
        {
            /// <summary>
            /// The owning CompareTracker. Load reads its Context and calls its GetFeatureName,
            /// GetWebNode and TrackChanges, so all the state this class touches lives there.
            /// </summary>
            private CompareTracker tracker;
            /// <summary>
            /// Stores the reference without checking it. A null tracker only fails once Load reads
            /// tracker.Context, where the exception is caught and logged.
            /// </summary>
            public SiteFeatureTracker(CompareTracker trackerBase)
            {
                tracker = trackerBase;
            }
            /// <summary>
            /// Releases nothing and leaves the shared CompareTracker undisposed, so that object's
            /// lifetime stays with its owner.
            /// </summary>
            public void Dispose()
            {
            }
            /// <summary>
            /// Walks each child web, collects feature display names from both sides, then loads the
            /// secondary trees for jobs 2 to 7 and starts change tracking. Any exception is
            /// only logged by the catch, so a failure anywhere stops the remaining steps
            /// without any signal to the caller.
            /// </summary>
            public async System.Threading.Tasks.Task Load()
            {
                try
                {
                    // A direct cast, so a context that is not a SharePointContext throws here and
                    // ends up in the catch.
                    SharePointContext spContext = (SharePointContext)tracker.Context;
                    // Starts as an empty Web and is replaced only when a Webs entry shares the
                    // child web's JobId. Otherwise the previous iteration's match, or this empty
                    // instance on the first pass, is added to primaryWebsList again.
                    Web primaryWeb = new Web();
                    // Never cleared, so it grows by one entry per child web and later iterations
                    // test every earlier match as well. The same Web object can appear more than
                    // once.
                    List<Web> primaryWebsList = new List<Web>();

                    // Display names taken from the matching web, in order and with repeats, plus a
                    // null placeholder for each name found only on the child web. A null in this
                    // list is what turns off the final pass.
                    List<string> primaryFeatures = new List<string>();
                    // Holds every display name seen on either side for the current child web, and
                    // clears at the start of each iteration.
                    HashSet<string> allPrimayFeatures = new HashSet<string>();

                    foreach (Web web in spContext.ChildWebs)
                    {
                        primaryFeatures.Clear();
                        allPrimayFeatures.Clear();
                        int primaryJobID = web.JobId;
                        // Looks up the first Webs entry with the same JobId, running the lookup
                        // once to test and again to take the value.
                        if (spContext.Webs.FirstOrDefault(w => w.JobId == primaryJobID) != null)
                            primaryWeb = spContext.Webs.First(w => w.JobId == primaryJobID);
                        primaryWebsList.Add(primaryWeb);
                        // Matches on the server-relative URL first and on ID only when no URL
                        // matches. If neither matches, web2 stays null and the child web is
                        // treated as having no counterpart features.
                        string id = web.ServerRelativeUrl;
                        Web web2 = spContext.Webs.FirstOrDefault(item => item.ServerRelativeUrl == id);
                        if (web2 == null)
                        {
                            string id2 = web.ID;
                            web2 = spContext.Webs.FirstOrDefault(item => item.ID == id2);
                        }
                        if (web2 != null && web2.SiteFeatures != null)
                        {
                            // A name repeated in web2.SiteFeatures appears repeatedly in
                            // primaryFeatures but only once in allPrimayFeatures. A feature with a
                            // null DisplayName also puts a null into primaryFeatures.
                            foreach (var feat in web2.SiteFeatures)
                            {
                                primaryFeatures.Add(feat.DisplayName);
                                allPrimayFeatures.Add(feat.DisplayName);
                            }
                        }

                        // Skipped when web.SiteFeatures is null, as on the guarded primary side
                        // above.
                        if (web.SiteFeatures != null)
                        foreach (var feature in web.SiteFeatures)
                        {
                            // Example: web2 has A and B and the child web has B and C. The set
                            // becomes {A, B, C} and primaryFeatures becomes [A, B, null], because
                            // C is the only name not already seen.
                            if (allPrimayFeatures.Contains(feature.DisplayName) == false)
                            {
                                allPrimayFeatures.Add(feature.DisplayName);
                                primaryFeatures.Add(null);
                            }
                            // Every web collected so far is tested against the current child web,
                            // not just the one matched in this iteration.
                            foreach (Web primaryListW in primaryWebsList)
                            {
                                Web primaryListItem = null;
                                // Three tests in order: the URL against the child's URL, the ID
                                // against the child's URL string, then the ID against the child's
                                // ID. The first that holds selects primaryListW.
                                if (primaryListW.ServerRelativeUrl == id)
                                {
                                    primaryListItem = primaryListW;
                                }
                                else if (primaryListW.ID == id)
                                {
                                    primaryListItem = primaryListW;
                                }
                                else
                                {
                                    string id2 = web.ID;
                                    if (primaryListW.ID == id2)
                                    {
                                        primaryListItem = primaryListW;
                                    }
                                }
                                if (primaryListItem != null)
                                {
                                    if (primaryListItem.SiteFeatures != null)
                                    {
                                        foreach (var itemCT in primaryListItem.SiteFeatures)
                                        {
                                            // The test looks at each feature of the matched web
                                            // (itemCT), while the lookups below all use the child
                                            // web's feature name (Name). The block therefore runs
                                            // once per matched-web feature whose name is missing
                                            // from primaryFeatures, repeating the same lookups
                                            // each time.
                                            if (primaryFeatures.Contains(itemCT.DisplayName) == false)
                                            {
                                                string Name = feature.DisplayName;
                                                SiteFeature siteFeatureInitle;
                                                // Resolves by display name first, then by comparing
                                                // the feature Id's string form with the same name.
                                                siteFeatureInitle = web.SiteFeatures.FirstOrDefault((item) => item.DisplayName == Name);
                                                if (siteFeatureInitle == null)
                                                {
                                                    siteFeatureInitle = web.SiteFeatures.FirstOrDefault((item) => item.Id.ToString() == Name);
                                                }
                                                CompareSourceSiteFeature siteFeaturesSource;
                                                // Looks up the source side in the matched web's
                                                // features in the same two ways. When the child
                                                // web's name is not there, siteFeaturesSource stays
                                                // null and the condition below skips the block.
                                                siteFeaturesSource = primaryListItem.SiteFeatures.FirstOrDefault((item) => item.DisplayName == Name);
                                                if (siteFeaturesSource == null)
                                                {
                                                    siteFeaturesSource = primaryListItem.SiteFeatures.FirstOrDefault((item) => item.Id.ToString() == Name);
                                                }
                                                siteFeatureInitle = web.SiteFeatures.FirstOrDefault((item) => item.DisplayName == Name);
                                                if (siteFeatureInitle == null)
                                                {
                                                    siteFeatureInitle = web.SiteFeatures.FirstOrDefault((item) => item.Id.ToString() == Name);
                                                }
                                                // Proceeds only when no CompareWebLoadData entry has
                                                // a Web and SourceWeb with equal JobId (compared as
                                                // strings), equal server-relative URL, and a
                                                // FeatureStates entry named after the source
                                                // feature's display name. The test inspects each
                                                // entry's own pair, not the current child web.
                                                if (siteFeaturesSource != null && !spContext.CompareWebLoadData.Any(m => m.Web != null && m.SourceWeb != null && m.FeatureStates != null
                                                    && m.Web.JobId.ToString() == m.SourceWeb.JobId.ToString()
                                                    && m.Web.ServerRelativeUrl == m.SourceWeb.ServerRelativeUrl && m.FeatureStates.Any(s => s.Name == siteFeaturesSource.DisplayName)))
                                                {
                                                    CompareTargetSiteFeature siteFeaturesTarget;
                                                    siteFeaturesTarget = web.SiteFeatures.FirstOrDefault((item) => item.DisplayName == Name);
                                                    if (siteFeaturesTarget == null)
                                                    {
                                                        siteFeaturesTarget = web.SiteFeatures.FirstOrDefault((item) => item.Id.ToString() == Name);
                                                    }
                                                    // Falls back to an empty target so the
                                                    // GetFeatureName call below can read its DisplayName
                                                    // and Id without a null reference.
                                                    if (siteFeaturesTarget == null)
                                                    {
                                                        siteFeaturesTarget = new CompareTargetSiteFeature();
                                                    }
                                                    if (siteFeaturesSource != null)
                                                    {
                                                        // Looks up the tree node of each side by job,
                                                        // primary flag and server-relative URL.
                                                        var node = spContext.GetWebNode(primaryListItem.JobId, primaryListItem.IsPrimary, primaryListItem.ServerRelativeUrl);
                                                        var node1 = spContext.GetWebNode(web.JobId, web.IsPrimary, web.ServerRelativeUrl);
                                                    }
                                                    // The source is resolved with a last argument of
                                                    // false and the target with true. The pass below
                                                    // uses the same pairing: false for the child web's
                                                    // own feature, true for features taken from Webs.
                                                    string feat1 = tracker.GetFeatureName(spContext, siteFeaturesSource.DisplayName, siteFeaturesSource.Id, false);
                                                    string feat2 = tracker.GetFeatureName(spContext, siteFeaturesTarget.DisplayName, siteFeaturesTarget.Id, true);

                                                }
                                            }
                                        }
                                    }
                                }

                            }
                        }

                        // Groups the set's entries. A HashSet holds each name once, so every group
                        // has one member and usefulOne yields every name in allPrimayFeatures.
                        // Example: {A, B, C} yields A, B and C.
                        var usefulOne = allPrimayFeatures.AsQueryable().GroupBy(item => item).Where(grp => grp.Count() == 1).Select(grp => grp.Key);
                        foreach (var featureInfo in usefulOne)
                        {
                            // The whole pass is skipped as soon as any name was seen only on the
                            // current child web.
                            if (primaryFeatures.Contains(null) == false)
                            {
                                string Name = featureInfo;
                                SiteFeature siteFeatureInitle;
                                string feat1 = null;
                                string feat2 = null;
                                // Unlike the earlier lookups, this one matches by display name
                                // only. The null-conditional leaves feat1 null when the child web
                                // has no feature list.
                                siteFeatureInitle = web.SiteFeatures?.FirstOrDefault((item) => item.DisplayName == Name);
                                if (siteFeatureInitle != null)
                                    feat1 = tracker.GetFeatureName(spContext, siteFeatureInitle.DisplayName, new Guid(siteFeatureInitle.Id.ToString()), false);
                                // Scans every web in the context, not only the webs matched to
                                // child webs.
                                foreach (Web pWeb in spContext.Webs)
                                {
                                    // No null check here, unlike on the child web side, so a web
                                    // whose SiteFeatures is null throws and ends the whole Load
                                    // through the catch.
                                    SiteFeature primaryItem = pWeb.SiteFeatures.FirstOrDefault((item) => item.DisplayName == Name);
                                    if (primaryItem != null)
                                    {
                                        // The first name found fills feat1 when the child web
                                        // supplied none. Every later one overwrites feat2.
                                        if (feat1 == null)
                                            feat1 = tracker.GetFeatureName(spContext, primaryItem.DisplayName, new Guid(primaryItem.Id.ToString()), true);
                                        else
                                            feat2 = tracker.GetFeatureName(spContext, primaryItem.DisplayName, new Guid(primaryItem.Id.ToString()), true);

                                        // Both branches break, so the scan stops as soon as two
                                        // names exist, whether they are equal or not. Example: if
                                        // the child web has A, feat1 comes from it and the first
                                        // web in Webs with A sets feat2 and ends the scan. If not,
                                        // the first web with A sets feat1 and the second sets
                                        // feat2.
                                        if (feat1 != null && feat2 != null && feat1 != feat2)
                                        {
                                            break;
                                        }
                                        else if (feat1 != null && feat2 != null && feat1 == feat2)
                                        {
                                            break;
                                        }
                                    }

                                }
                                feat1 = null; feat2 = null;
                            }

                        }
                    }

                    // Six blocks, one per scan job from 2 through 7 and all on the non-primary
                    // side, run in turn. Each depends only on its own tree node, and an exception
                    // in one skips the later jobs and TrackChanges.
                    TreeNodeInformation treeNodeTable2 = spContext.GetTreeNode(new ScanJobInformation() { JobId = 2, IsPrimary = false });
                    // A job is loaded only when its tree node exists and its ChildNodes has an
                    // Ordinal above zero. A missing or empty node just moves on to the next job.
                    if (treeNodeTable2 != null && treeNodeTable2.ChildNodes != null && treeNodeTable2.ChildNodes.Ordinal > 0)
                    {
                        // Direct casts to SPTreeNodeInformation supply the scope URL and scope. A
                        // node of another type throws InvalidCastException into the catch.
                        ScanJobInformation jobInformation = new ScanJobInformation() { JobId = 2, IsPrimary = false, ScopeUrl = ((SPTreeNodeInformation)treeNodeTable2).ServerRelativeUrl, Scope = ((SPTreeNodeInformation)treeNodeTable2).Scope };
                        // Each job's node request is awaited before the next job starts, so the
                        // loads run one after another, not in parallel.
                        var childNode = await tracker.GetWebNode(spContext, jobInformation, "SiteCollectionstree");
                        var secondaryNode = spContext.GetWebNode(jobInformation.JobId, jobInformation.IsPrimary, ((SPTreeNodeInformation)treeNodeTable2).ServerRelativeUrl);
                        // A null result from GetWebNode skips the call to r for this job without
                        // stopping the others.
                        if (childNode != null)
                            await spContext.r(childNode);

                    }
                    // Same steps as job 2, keyed to job 3's tree node.
                    TreeNodeInformation treeNodeTable3 = spContext.GetTreeNode(new ScanJobInformation() { JobId = 3, IsPrimary = false });
                    if (treeNodeTable3 != null && treeNodeTable3.ChildNodes != null && treeNodeTable3.ChildNodes.Ordinal > 0)
                    {
                        ScanJobInformation jobInformation = new ScanJobInformation() { JobId = 3, IsPrimary = false, ScopeUrl = ((SPTreeNodeInformation)treeNodeTable3).ServerRelativeUrl, Scope = ((SPTreeNodeInformation)treeNodeTable3).Scope };
                        var childNode = await tracker.GetWebNode(spContext, jobInformation, "SiteCollectionstree");
                        var secondaryNode = spContext.GetWebNode(jobInformation.JobId, jobInformation.IsPrimary, ((SPTreeNodeInformation)treeNodeTable3).ServerRelativeUrl);
                        if (childNode != null)
                            await spContext.r(childNode);
                    }
                    // Same steps for job 4. Its result does not depend on whether job 3 was loaded
                    // or skipped.
                    TreeNodeInformation treeNodeTable4 = spContext.GetTreeNode(new ScanJobInformation() { JobId = 4, IsPrimary = false });
                    if (treeNodeTable4 != null && treeNodeTable4.ChildNodes != null && treeNodeTable4.ChildNodes.Ordinal > 0)
                    {
                        ScanJobInformation jobInformation = new ScanJobInformation() { JobId = 4, IsPrimary = false, ScopeUrl = ((SPTreeNodeInformation)treeNodeTable4).ServerRelativeUrl, Scope = ((SPTreeNodeInformation)treeNodeTable4).Scope };
                        var childNode = await tracker.GetWebNode(spContext, jobInformation, "SiteCollectionstree");
                        var secondaryNode = spContext.GetWebNode(jobInformation.JobId, jobInformation.IsPrimary, ((SPTreeNodeInformation)treeNodeTable4).ServerRelativeUrl);
                        if (childNode != null)
                            await spContext.r(childNode);
                    }
                    // Same steps for job 5, again reached only if the earlier blocks did not
                    // throw.
                    TreeNodeInformation treeNodeTable5 = spContext.GetTreeNode(new ScanJobInformation() { JobId = 5, IsPrimary = false });
                    if (treeNodeTable5 != null && treeNodeTable5.ChildNodes != null && treeNodeTable5.ChildNodes.Ordinal > 0)
                    {
                        ScanJobInformation jobInformation = new ScanJobInformation() { JobId = 5, IsPrimary = false, ScopeUrl = ((SPTreeNodeInformation)treeNodeTable5).ServerRelativeUrl, Scope = ((SPTreeNodeInformation)treeNodeTable5).Scope };
                        var childNode = await tracker.GetWebNode(spContext, jobInformation, "SiteCollectionstree");
                        var secondaryNode = spContext.GetWebNode(jobInformation.JobId, jobInformation.IsPrimary, ((SPTreeNodeInformation)treeNodeTable5).ServerRelativeUrl);
                        if (childNode != null)
                            await spContext.r(childNode);
                    }
                    // Same steps for job 6.
                    TreeNodeInformation treeNodeTable6 = spContext.GetTreeNode(new ScanJobInformation() { JobId = 6, IsPrimary = false });
                    if (treeNodeTable6 != null && treeNodeTable6.ChildNodes != null && treeNodeTable6.ChildNodes.Ordinal > 0)
                    {
                        ScanJobInformation jobInformation = new ScanJobInformation() { JobId = 6, IsPrimary = false, ScopeUrl = ((SPTreeNodeInformation)treeNodeTable6).ServerRelativeUrl, Scope = ((SPTreeNodeInformation)treeNodeTable6).Scope };
                        var childNode = await tracker.GetWebNode(spContext, jobInformation, "SiteCollectionstree");
                        var secondaryNode = spContext.GetWebNode(jobInformation.JobId, jobInformation.IsPrimary, ((SPTreeNodeInformation)treeNodeTable6).ServerRelativeUrl);
                        if (childNode != null)
                            await spContext.r(childNode);
                    }
                    // Job 7 is the last block. Finishing it without an exception is the only path
                    // to TrackChanges.
                    TreeNodeInformation treeNodeTable7 = spContext.GetTreeNode(new ScanJobInformation() { JobId = 7, IsPrimary = false });
                    if (treeNodeTable7 != null && treeNodeTable7.ChildNodes != null && treeNodeTable7.ChildNodes.Ordinal > 0)
                    {
                        ScanJobInformation jobInformation = new ScanJobInformation() { JobId = 7, IsPrimary = false, ScopeUrl = ((SPTreeNodeInformation)treeNodeTable7).ServerRelativeUrl, Scope = ((SPTreeNodeInformation)treeNodeTable7).Scope };
                        var childNode = await tracker.GetWebNode(spContext, jobInformation, "SiteCollectionstree");
                        var secondaryNode = spContext.GetWebNode(jobInformation.JobId, jobInformation.IsPrimary, ((SPTreeNodeInformation)treeNodeTable7).ServerRelativeUrl);
                        if (childNode != null)
                            await spContext.r(childNode);
                    }
                    // Reached only when the web walk and all six job blocks finish without an
                    // exception. TrackChanges is awaited, so the task returned by Load ends after
                    // it.
                    await tracker.TrackChanges();
                }
                catch (System.Exception ex)
                {
                    // The exception is logged under the "TrackBase" source and "Load()" label and
                    // not rethrown, so the returned task completes normally.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load()", ex);
                }
            }
        }
    }
}
