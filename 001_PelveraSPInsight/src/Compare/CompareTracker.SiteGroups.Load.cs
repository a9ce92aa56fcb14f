/*
 * Rebuilds the stored site-group comparison from the webs the tracker has already loaded,
 * replacing whatever the SourceSiteGroups and TargetSiteGroups tables held before. Webs are
 * matched across runs by server-relative URL when the agents differ and by web ID otherwise, and
 * their groups are matched by name or by ID in the same way. For each matched group, the primary
 * run's copy becomes a source row, and each other run's copy becomes a target row that carries its
 * differences from the primary copy and a Same or Different flag. All input comes from the
 * tracker's compareDataModelWebs, nodeInfoList and _agentType fields, and the method records
 * Groups in tracker.dictionarynodes when it ends, even after a failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Data.Entity;
using Pelvera.Windows.Application;
using Pelvera.Windows.Application.Logging;
using System.Runtime.Serialization.Json;
using System.Xml;
using System.Data;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Compare;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models;
using System.Collections.Concurrent;
using Pelvera.SPInsight.UserControls;
using System.Data.Entity.Core.Objects;
using System.Windows.Forms;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.SPInsight.Core.Compare;
namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class GroupTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Walks the web keys one at a time and awaits a save after every row it adds, so rows
            /// are committed in the order they are built.
            /// </summary>
            public async Task Load(string objectType, SharePointContext source, SharePointContext target)
            {
                // One context on the tracker's connection string serves the whole run and is
                // disposed at the end.
                using (SharePointContext context = new SharePointContext(tracker.DBConnectionString.GetConnectionString()))
                {
                    // Both tables are cleared first so this run replaces the previous comparison;
                    // the removals are only queued here and reach the database with the first
                    // SaveChangesAsync below or with SaveChanges in finally.
                    context.SourceSiteGroups.RemoveRange(context.SourceSiteGroups);
                    context.TargetSiteGroups.RemoveRange(context.TargetSiteGroups);
                    // Takes the JobId of the first node marked IsPrimary, or 0 when none is
                    // marked; unless some web carries JobId 0, ifWebIndex is then -1 for every key
                    // and no source rows are written.
                    int primaryJobID = tracker.nodeInfoList.Where(m => m.IsPrimary).Select(m => m.JobId).FirstOrDefault();

                    try
                    {
                        List<Web> webs = new List<Web>();
                        List<string> columns = new List<string>();
                        if (tracker.compareDataModelWebs != null)
                        {
                            // Picks the key that identifies one web across runs: ServerRelativeUrl
                            // for different agents, ID for the same agent.
                            if (tracker._agentType == AgentType.DifferentAgent)
                                columns.AddRange(tracker.compareDataModelWebs.Select(item => item.ServerRelativeUrl).ToList());
                            else
                                columns.AddRange(tracker.compareDataModelWebs.Select(item => item.ID).ToList());
                            // webs holds only the primary run's webs in the same-agent case, and
                            // every web in the different-agent case. It is the list that
                            // ifWebIndex points into, always at a primary run's web.
                            webs.AddRange(tracker.compareDataModelWebs.Where(m =>
                            {
                                if (tracker._agentType == AgentType.DifferentAgent)
                                    return (true);
                                else
                                    return (m.JobId == primaryJobID);
                            }));

                        }
                        // The HashSet drops repeated keys, so a web present in three runs is
                        // processed once for its key.
                        HashSet<string> webColumns = new HashSet<string>(columns);
                        columns = null;
                        // Each pass handles one web key and writes the source and target rows for
                        // every group of the webs sharing it.
                        foreach (string id in webColumns)
                        {

                            List<Web> websToCompare = new List<Web>();
                            // -1 means the key has no primary web in webs. In that case no source
                            // row is written and no differences are computed, but target rows can
                            // still be stored.
                            int ifWebIndex = 0;
                            // In the same-agent case webs holds only primary webs, so matching by
                            // ID alone already lands on the primary run's web.
                            if (tracker._agentType == AgentType.DifferentAgent)
                                ifWebIndex = (webs).FindIndex(m => m.ServerRelativeUrl == id && m.JobId == primaryJobID);
                            else
                                ifWebIndex = (webs).FindIndex(m => m.ID == id);
                            // All webs sharing the key, from every run, in tracker.compareDataModelWebs order.
                            if (tracker._agentType == AgentType.DifferentAgent)
                                websToCompare.AddRange((from item in tracker.compareDataModelWebs where item.ServerRelativeUrl == id select item).ToList());
                            else
                                websToCompare.AddRange((from item in tracker.compareDataModelWebs where item.ID == id select item).ToList());

                            // Together with the inner loop, this pairs each web with the node
                            // entries of its own run; a web whose JobId has no entry in
                            // nodeInfoList is skipped.
                            foreach (Web web in websToCompare)
                            {
                                foreach (SPTreeNodeInformation treeNodeInformation in tracker.nodeInfoList)
                                {
                                    if (web.JobId != treeNodeInformation.JobId)
                                        continue;
                                    List<string> groupColoumns = new List<string>();
                                    // Webs whose WebGroups is null add no keys, so the group keys
                                    // are the union across the other runs. For example, groups
                                    // {A,B} in one run and {B,C} in another give the keys A, B and C.
                                    if (web.WebGroups != null)
                                        foreach (Web a in websToCompare.Where(w => w.WebGroups != null))
                                        {
                                            if (tracker._agentType == AgentType.DifferentAgent)
                                                groupColoumns.AddRange(a.WebGroups.Select(item => item.Name).ToList());
                                            else
                                                groupColoumns.AddRange(a.WebGroups.Select(item => item.ID.ToString()).ToList());
                                        }

                                    // Deduplicates the union, so a group present in several runs
                                    // is handled once for this web key.
                                    HashSet<string> groupColumns = new HashSet<string>(groupColoumns);
                                    groupColoumns = null;
                                    foreach (string siteColumn in groupColumns)
                                    {
                                        // Only the first web in websToCompare gets past this
                                        // check, so all rows for this key are built during its
                                        // pass; when that first web has null WebGroups the key set
                                        // above is empty and nothing is written for the key.
                                        if (web != websToCompare[0])
                                            continue;
                                        // A fresh source row is prepared per group key and is
                                        // filled only if the primary web holds the group.
                                        CompareSourceGroup compareSourceGroup = new CompareSourceGroup();
                                        Group groupObj1 = new Group();
                                        // OrderBy on a bool puts false before true, so the primary
                                        // run's webs come first and groupObj1 is set before any
                                        // target web is compared; the sort is stable, so other
                                        // webs keep their order. For example, webs of jobs 7, 3
                                        // (primary) and 9 are visited as 3, 7, 9.
                                        foreach (Web webToCompare in websToCompare.OrderBy(w => w.JobId != primaryJobID))
                                        {
                                            foreach (SPTreeNodeInformation spTreeNodeInformation1 in tracker.nodeInfoList)
                                            {
                                                if (webToCompare.JobId == spTreeNodeInformation1.JobId)
                                                {
                                                    // The source row is taken from webs[ifWebIndex], the
                                                    // primary run's web in webs, not from webToCompare.
                                                    if (spTreeNodeInformation1.IsPrimary && !ifWebIndex.Equals(-1))
                                                    {
                                                        // Through the ?? fallback, noOfGroup is -1 both when
                                                        // the group is absent and when WebGroups is null;
                                                        // only a found group yields a source row.
                                                        int noOfGroup = 0;
                                                        if (tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            // groupObj1 becomes null when the primary web lacks
                                                            // this group, which turns off the difference
                                                            // calculation for every target web of this key.
                                                            groupObj1 = webs[ifWebIndex].WebGroups?.Where(m => m.Name == siteColumn).FirstOrDefault();
                                                        }
                                                        else
                                                        {
                                                            groupObj1 = webs[ifWebIndex].WebGroups?.Where(m => m.ID.ToString() == siteColumn).FirstOrDefault();
                                                        }
                                                        if (tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            noOfGroup = webs[ifWebIndex].WebGroups?.FindIndex(m => m.Name == siteColumn) ?? -1;
                                                        }
                                                        else
                                                        {
                                                            noOfGroup = webs[ifWebIndex].WebGroups?.FindIndex(m => m.ID.ToString() == siteColumn) ?? -1;
                                                        }
                                                        if (!noOfGroup.Equals(-1))
                                                        {
                                                            compareSourceGroup.Url = groupObj1.Web.Url;
                                                            compareSourceGroup.SiteId = groupObj1.Web.ID;
                                                            compareSourceGroup.ServerRelativeUrl = groupObj1.Web.ServerRelativeUrl;
                                                            compareSourceGroup.SiteUniqueId = groupObj1.Web.uniqueId;
                                                            compareSourceGroup.jobId = groupObj1.Web.JobId;
                                                            compareSourceGroup.SiteGroupId = groupObj1.ID.ToString();
                                                            compareSourceGroup.SiteGroupUniqueId = groupObj1.uniqueId;
                                                            compareSourceGroup.SiteGroupName = groupObj1.Name;
                                                            context.SourceSiteGroups.Add(compareSourceGroup);
                                                            // Saving here stores the source row before any
                                                            // target row that links to it is added.
                                                            await context.SaveChangesAsync();
                                                        }
                                                    }

                                                    // Created for every matching node, the primary one
                                                    // included, but only filled and used in the
                                                    // non-primary branch below.
                                                    ComparisonDetails tobeComparedDetails = new ComparisonDetails { Type = SPTreeNodeType.Groups };
                                                    CompareTargetGroup compareTargetGroup = new CompareTargetGroup();

                                                    Group groupObj2 = new Group();
                                                    // Each web from another run is a target, and its
                                                    // copy of the group is looked up by the same key as
                                                    // the source.
                                                    if (!spTreeNodeInformation1.IsPrimary)
                                                    {
                                                        if (tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            groupObj2 = webToCompare.WebGroups?.Where(m => m.Name == siteColumn).FirstOrDefault();
                                                        }
                                                        else
                                                        {
                                                            groupObj2 = webToCompare.WebGroups?.Where(m => m.ID.ToString() == siteColumn).FirstOrDefault();
                                                        }
                                                        int noOfGroup = 0;
                                                        if (tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            noOfGroup = webToCompare.WebGroups?.FindIndex(m => m.Name == siteColumn) ?? -1;
                                                        }
                                                        else
                                                        {
                                                            noOfGroup = webToCompare.WebGroups?.FindIndex(m => m.ID.ToString() == siteColumn) ?? -1;
                                                        }

                                                        // groupObj1 keeps its value from the primary web,
                                                        // which this loop visits first. groupObj2 may be
                                                        // null when the target run lacks the group.
                                                        if (!ifWebIndex.Equals(-1) && groupObj1 != null)
                                                        {
                                                            GroupViewModel groupViewModel = new GroupViewModel(groupObj1);
                                                            GroupViewModel groupViewModel1 = new GroupViewModel(groupObj2);
                                                            // Differences are also computed when groupObj2 is
                                                            // null, but then no target row is stored below and
                                                            // the result is dropped.
                                                            tobeComparedDetails.differences = GroupViewModelExtension.GetDifference(groupViewModel, groupViewModel1);
                                                        }
                                                        // A target web without this group produces no target
                                                        // row, so a group missing from a target run leaves
                                                        // only its source row.
                                                        if (groupObj2 != null)
                                                        {
                                                            compareTargetGroup.Url = groupObj2.Web.Url;
                                                            compareTargetGroup.SiteId = groupObj2.Web.ID;
                                                            compareTargetGroup.ServerRelativeUrl = groupObj2.Web.ServerRelativeUrl;
                                                            compareTargetGroup.SiteUniqueId = groupObj2.Web.uniqueId;
                                                            compareTargetGroup.jobId = groupObj2.Web.JobId;
                                                            compareTargetGroup.SiteGroupId = groupObj2.ID.ToString();
                                                            compareTargetGroup.SiteGroupUniqueId = groupObj2.uniqueId;
                                                            compareTargetGroup.SiteGroupName = groupObj2.Name;

                                                            // These ids are set on tobeComparedDetails, which
                                                            // stays local; only its differences reach the stored
                                                            // row.
                                                            tobeComparedDetails.UniqueId = groupObj2.Web.uniqueId;
                                                            tobeComparedDetails.JobId = groupObj2.Web.JobId;

                                                            // The link is set only when
                                                            // compareSourceGroup.uniqueId is nonzero; a source
                                                            // row never added for this key keeps its default 0
                                                            // and the target row is stored unlinked.
                                                            if (compareSourceGroup.uniqueId != 0)
                                                            {
                                                                compareTargetGroup.SourceSiteGroup = compareSourceGroup;
                                                            }
                                                            // Joins the differences with commas: a list of Title
                                                            // and Owner builds "Title,Owner," before the
                                                            // trailing comma is cut; a null or empty list leaves
                                                            // Difference unset.
                                                            string difference = "";
                                                            if (tobeComparedDetails.differences != null)
                                                            {
                                                                foreach (var diffs in tobeComparedDetails.differences)
                                                                {
                                                                    difference = difference + diffs + ",";
                                                                }
                                                            }
                                                            if (difference != "")
                                                            {
                                                                // Drops the final comma, so "Title,Owner," becomes
                                                                // "Title,Owner".
                                                                string differenceString = difference.Substring(0, difference.Length - 1);
                                                                compareTargetGroup.Difference = differenceString;
                                                            }
                                                            // Flag stays unset when differences is null, which
                                                            // happens when the primary web lacks the group or
                                                            // ifWebIndex is -1; an empty list gives Same and a
                                                            // non-empty one Different.
                                                            if (tobeComparedDetails.differences != null)
                                                            {
                                                                if (tobeComparedDetails.differences.Count > 0)
                                                                {
                                                                    compareTargetGroup.Flag = "Different";
                                                                }
                                                                else
                                                                {
                                                                    compareTargetGroup.Flag = "Same";
                                                                }
                                                            }
                                                            // Saved at once, like the source row, so each target
                                                            // row is committed before the next group is
                                                            // compared.
                                                            context.TargetSiteGroups.Add(compareTargetGroup);
                                                            await context.SaveChangesAsync();
                                                        }
                                                    }

                                                }
                                            }
                                        }
                                    }
                                }
                            }



                        }

                    }
                    catch (Exception ex)
                    {
                        // Any exception ends the whole load, leaving rows already saved in place;
                        // it is logged and not rethrown, so the returned task still completes
                        // normally.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                    }

                    finally
                    {
                        // Runs after success or failure and commits anything still queued, such as
                        // the table clears when no row was ever saved.
                        context.SaveChanges();
                        // Groups is recorded in tracker.dictionarynodes whether or not the load
                        // succeeded.
                        tracker.dictionarynodes.Add(SPTreeNodeType.Groups, "Groups");
                    }
                }
            }
        }
    }
}
