/*
 * Compares site groups between a source and a target environment for one compare job. Load reads
 * the target instance from settings and builds a target context and data access, and TrackChanges
 * then does the comparison. It loads the primary job's source webs and the job's compare map,
 * collects source and target site groups split into primary and non-primary sites, and keeps
 * source groups by name rules. Each target group whose name matches a kept source group on the
 * same side of that split is passed to compareIndividuals, and the results are gathered into a
 * list of ComparisonDetails.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;


using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;

using Dto = Pelvera.SPInsight.Core.Models.DataModels;


namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class BasicTracker : ITracker, IDisposable
        {
        }


        internal partial class CompTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Owning tracker, which supplies the settings reader and the job id used by Load and
            /// TrackChanges.
            /// </summary>
            private CompareTracker trackerBase;

            public CompTracker(CompareTracker trackerBase)
            {
                this.trackerBase = trackerBase;
            }

            public void Dispose()
            {
            }

            /// <summary>
            /// Reads the integer TargetSPInstance setting and creates a context from an empty
            /// string and that value, then asks the target sites factory for a data access object
            /// bound to that context.
            /// </summary>
            public async Task Load()
            {
                var targetSPInstance = await trackerBase.settingsReader.ReadIntSetting(SPInsightSetting.TargetSPInstance);
                targetSPCtx = DataModelTools.CreateSPContext(string.Empty, targetSPInstance.Value);

                var sourceAccessProviderWithContextFactory = targetSitesDataAccessWithContextFactory;
                targetSiteDataAccess = sourceAccessProviderWithContextFactory.CreateDataAccessWithContext(targetSPCtx);
            }


            /// <summary>
            /// Runs sequentially: each load and each compareIndividuals call is awaited before the
            /// next starts.
            /// </summary>
            public async Task TrackChanges()
            {
                var jobSourcSitees = await sourceSiteCollNodeAccess.LoadSourceSiteCollection();
                List<SPTreeNodeInformation> jobSourceSites = jobSourcSitees.ToList();
                // Single throws if the loaded sites contain no primary entry or more than one.
                var primaryJobID = jobSourceSites.Single(m => m.IsPrimary).JobId;

                // Only webs belonging to the primary site's job are kept for the checks below.
                List<Web> sourceWebs = (await loadWebs(sourceSiteDataAccess)).Where(w => w.JobId == primaryJobID).ToList();
                List<Core.Interop.ServerToServerMapItem> compareResult = jobDataAccessFactory.CreateDataAccess().LoadCompareTargetSiteMap(trackerBase.jobID);
                // Both filters below test against the compare map's destination URLs, so a web
                // with ServerRelativeUrl "/sites/a" is left out of webUrls2create when the map
                // contains "/sites/a".
                List<string> newWebIds = compareResult.Select(m => m.DestinationItemUrl).ToList();
                List<string> webUrls2create = sourceWebs.Where(m => !newWebIds.Contains(m.ServerRelativeUrl)).Select(m => m.ServerRelativeUrl).ToList();
                List<string> webIds2create = sourceWebs.Where(m => !newWebIds.Contains(m.ID)).Select(m => m.ID).ToList();

                List<SPTreeNodeInformation> sourceSites = (await loadSourceSites()).ToList();
                List<SPTreeNodeInformation> targetSites = (await loadTargetSites()).ToList();

                List<CompareSourceGroup> sourceGroups = new List<CompareSourceGroup>();
                List<CompareSourceGroup> sourcePrimaryGroups = new List<CompareSourceGroup>();
                // A group named exactly "Users" is always kept; any other name is kept only
                // through the template entry lookup in the else branch.
                foreach (var sourceSite in sourceSites)
                {
                    foreach (var sourceGroup in sourceGroupAccess.LoadGroupX(sourceSite))
                    {
                        var Name = sourceGroup.Name;
                        if (Name == "Users")
                        {
                            if (sourceSite.IsPrimary)
                            {
                                sourcePrimaryGroups.Add(new CompareSourceGroup(new List<Group> { sourceGroup }, sourceSite, CompareResultType.Same));
                            }
                            else
                            {
                                sourceGroups.Add(new CompareSourceGroup(new List<Group> { sourceGroup }, sourceSite, CompareResultType.Same));
                            }
                        }
                        else
                        {
                            // Every entry is first set to "Users" and then renamed by id, with 106
                            // and 107 both becoming "Hierarchy Managers"; the entries are changed
                            // in place on each pass, so listTemplateInfo keeps these names
                            // afterwards.
                            foreach (ServerToServerItem item in listTemplateInfo.entries)
                            {
                                item.Name = "Users";
                                if (item.id == "104")
                                {
                                    item.Name = "Members";
                                }
                                if (item.id == "105")
                                {
                                    item.Name = "Approvers";
                                }
                                if (item.id == "106")
                                {
                                    item.Name = "Hierarchy Managers";
                                }
                                if (item.id == "107")
                                {
                                    item.Name = "Hierarchy Managers";
                                }
                            }
                            // Collects the ids of entries whose name equals the group's name and
                            // keeps the group only when the first of them is "100"; for example, a
                            // group named "Members" matches entry 104, so Ids starts with "104"
                            // and the group is skipped.
                            var Ids = listTemplateInfo.entries.Where(m => m.Name == Name).Select(m => m.id).ToList();
                            if (Ids.FirstOrDefault() == "100")
                            {
                                if (sourceSite.IsPrimary)
                                {
                                    sourcePrimaryGroups.Add(new CompareSourceGroup(new List<Group> { sourceGroup }, sourceSite, CompareResultType.Same));
                                }
                                else
                                {
                                    sourceGroups.Add(new CompareSourceGroup(new List<Group> { sourceGroup }, sourceSite, CompareResultType.Same));
                                }
                            }
                        }
                    }
                }

                List<CompareTargetGroup> targetGroups = new List<CompareTargetGroup>();
                List<CompareTargetGroup> targetPrimaryGroups = new List<CompareTargetGroup>();
                foreach (var targetSite in targetSites)
                {
                    foreach (var group in targetGroupAccess.LoadGroupX(targetSite))
                    {
                        var targetGroup = group;
                        string id = targetGroup.ID.ToString();
                        // Groups whose id text is empty or equals this fixed value are not
                        // compared.
                        if (String.IsNullOrEmpty(id) || id == "1073741823")
                        {
                            continue;
                        }

                        // Target groups are split by site in the same way as the source groups, so
                        // primary groups are matched only with primary groups.
                        if (targetSite.IsPrimary)
                        {
                            targetPrimaryGroups.Add(new CompareTargetGroup(new List<Group> { targetGroup }, targetSite, CompareResultType.Same, targetGroup));
                        }
                        else
                        {
                            targetGroups.Add(new CompareTargetGroup(new List<Group> { targetGroup }, targetSite, CompareResultType.Same, targetGroup));
                        }
                    }
                }

                var groupDetails = new List<ComparisonDetails>();
                // Each wrapper holds a single group, so flattening gives one Group per kept group.
                List<Group> primarySourceGroups = sourcePrimaryGroups.SelectMany(m => m.Group).ToList();
                List<Group> primaryTargetGroups = targetPrimaryGroups.SelectMany(m => m.Group).ToList();
                // Names are compared with string equality, which is case-sensitive; target groups
                // with no equally named primary source group are not compared.
                var primMatchingTargetGroups = primaryTargetGroups.Where(m => primarySourceGroups.Any(g => g.Name == m.Name));
                foreach (var item in primMatchingTargetGroups)
                {
                    if (primarySourceGroups.Exists(g => g.Name == item.Name))
                    {
                        // The restriction context falls back to its default value when none is
                        // set, and the result is appended to groupDetails.
                        groupDetails.Add(await compareIndividuals(trackerBase.jobID, CompareUtility.CurrentRestrictionContext.GetValueOrDefault(), item, groupID, sourceSPCtx, row, column, CompareObjectType.SiteGroup, cancellationToken));
                    }
                }
                // The non-primary pass matches flattened target groups against the source wrappers
                // by name, in the same way as the primary pass above.
                var matchingTargetGroups = targetGroups.SelectMany(m => m.Group).Where(m => sourceGroups.Any(g => g.Name == m.Name));
                foreach (var item in matchingTargetGroups)
                {
                    if (sourceGroups.Exists(g => g.Name == item.Name))
                    {
                        groupDetails.Add(await compareIndividuals(trackerBase.jobID, CompareUtility.CurrentRestrictionContext.GetValueOrDefault(), item, groupID, sourceSPCtx, row, column, CompareObjectType.SiteGroup, cancellationToken));
                    }
                }
            }
        }
    }
}
