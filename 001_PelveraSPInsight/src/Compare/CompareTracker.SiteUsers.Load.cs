/*
 * Rebuilds the stored user comparison between the compared jobs. It clears the source and target
 * user tables, matches webs from every job by a shared key, and then matches users inside each
 * matched web. The key is ServerRelativeUrl and Name when the agent type is DifferentAgent, and ID
 * otherwise. Users from the primary job's web become source rows. Each matching user in a
 * non-primary job's web becomes a target row carrying a difference list from
 * UserViewModel.GetDifference, a Same/Different flag and a link to its source row. Rows are saved
 * as they are added, and a final save plus registration of the User node run even when an error is
 * logged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application;

namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// Class CompareTracker.
    /// </summary>
    public partial class CompareTracker : IDisposable
    {
        #region UserTracker
        /// <summary>
        /// Class UserTracker.
        /// </summary>
        internal partial class UserTracker : ITracker, IDisposable
        {
            #region Load
            /// <summary>
            /// Loads the specified web.
            /// </summary>
            /// <param name="web">The web.</param>
            /// <returns>Task.</returns>
            public async Task Load(Web web)
            {
                // One context serves the whole load, so the removals, every added row and the
                // final save share a single unit of work; it is disposed after the finally block
                // below has run.
                using (SharePointContext context = new SharePointContext(tracker.DBConnectionString.GetConnectionString()))
                {
                    // The outer try/finally makes the last save and the User node registration run
                    // whether the comparison finished or the inner catch logged a failure.
                    try
                    {
                        try
                        {
                            // Clearing both tables first makes each load replace the previous
                            // comparison instead of appending to it; the removals are only marked
                            // here and reach the store with the first SaveChangesAsync or the
                            // final SaveChanges.
                            context.SourceSiteUsers.RemoveRange(context.SourceSiteUsers);
                            context.TargetSiteUsers.RemoveRange(context.TargetSiteUsers);
                            // Takes the JobId of the first primary node; with no primary node this
                            // is 0, so primaryCollection ends up empty unless some web has JobId
                            // 0.
                            int primaryJobID = tracker.nodeInfoList.Where(m => m.IsPrimary).Select(m => m.JobId).FirstOrDefault();
                            List<Web> primaryCollection = new List<Web>();
                            List<string> WebIds = new List<string>();
                            if (tracker.compareDataModelWebs != null)
                            {
                                // Webs are matched across jobs by ServerRelativeUrl for
                                // DifferentAgent and by ID otherwise; the same choice is repeated
                                // for every web lookup below so keys and searches agree.
                                if (tracker._agentType == AgentType.DifferentAgent)
                                    WebIds.AddRange(tracker.compareDataModelWebs.Select(item => item.ServerRelativeUrl).ToList());
                                else
                                    WebIds.AddRange(tracker.compareDataModelWebs.Select(item => item.ID).ToList());

                                // primaryCollection holds only webs from the primary job, the side
                                // every other job is compared against.
                                primaryCollection.AddRange(tracker.compareDataModelWebs.Where(m => m.JobId == primaryJobID));
                            }

                            // The HashSet drops duplicate keys, so a web present in several jobs
                            // is handled once per key, e.g. keys ["/a", "/a", "/b"] give two
                            // passes.
                            HashSet<string> objectCollection = new HashSet<string>(WebIds);
                            WebIds = null;
                            foreach (string id in objectCollection)
                            {
                                List<Web> secondaryCollection = new List<Web>();
                                int id1 = 0;
                                // id1 is the position of this key's web in primaryCollection, or
                                // -1 when the primary job has no such web; -1 later blocks source
                                // rows and difference calculation.
                                if (tracker._agentType == AgentType.DifferentAgent)
                                    id1 = primaryCollection.FindIndex(m => m.ServerRelativeUrl == id);
                                else
                                    id1 = primaryCollection.FindIndex(m => m.ID == id);

                                // secondaryCollection gathers the web with this key from every
                                // job, primary included, in the order of compareDataModelWebs.
                                if (tracker._agentType == AgentType.DifferentAgent)
                                    secondaryCollection.AddRange(tracker.compareDataModelWebs.Where(m => m.ServerRelativeUrl == id).ToList());
                                else
                                    secondaryCollection.AddRange(tracker.compareDataModelWebs.Where(m => m.ID == id).ToList());

                                foreach (Web web2 in secondaryCollection)
                                {
                                    int index = 0;
                                    // Only nodes whose JobId equals this web's job pass the check
                                    // below.
                                    foreach (SPTreeNodeInformation information in tracker.nodeInfoList)
                                    {
                                        if (web2.JobId == information.JobId)
                                        {
                                            List<string> objectCollection1 = new List<string>();
                                            // User keys are collected from all webs in
                                            // secondaryCollection, not just web2, so a user
                                            // present only in a non-primary job still gets a pass
                                            // and can yield a target row; if web2 itself has no
                                            // user list the set is empty.
                                            if (web2.WebUsers != null)
                                            {
                                                foreach (Web item in secondaryCollection.Where(w => w.WebUsers != null))
                                                {
                                                    // Users are keyed by Name for DifferentAgent and by
                                                    // ID as a string otherwise, mirroring the web key
                                                    // choice.
                                                    if (tracker._agentType == AgentType.DifferentAgent)
                                                        objectCollection1.AddRange(item.WebUsers.Select(item1 => item1.Name).ToList());
                                                    else
                                                        objectCollection1.AddRange(item.WebUsers.Select(item1 => item1.ID.ToString()).ToList());
                                                }
                                            }
                                            // Deduplicated so a user found in several jobs is
                                            // compared once per key.
                                            HashSet<string> objectCollection2 = new HashSet<string>(objectCollection1);
                                            objectCollection1 = null;
                                            foreach (string id2 in objectCollection2)
                                            {
                                                // The comparison for a key is built only while web2
                                                // is the first web of secondaryCollection, because
                                                // that pass already walks every job's web in the
                                                // inner loop.
                                                if (web2 == secondaryCollection[0])
                                                {
                                                    CompareSourceUser sourceUser = new CompareSourceUser();
                                                    // sourceUser and user are created per user key; user
                                                    // is then carried from the primary web to the later
                                                    // non-primary webs of the same pass.
                                                    User user = new User();
                                                    // Ordering by JobId != primaryJobID puts the primary
                                                    // web first (false sorts before true), so user and
                                                    // sourceUser are filled before any target is
                                                    // compared against them.
                                                    foreach (Web web3 in secondaryCollection.OrderBy(w => w.JobId != primaryJobID))
                                                    {
                                                        int index1 = 0;
                                                        foreach (SPTreeNodeInformation information1 in tracker.nodeInfoList)
                                                        {
                                                            if (information1.JobId == web3.JobId)
                                                            {
                                                                // Source rows come only from the primary node, and
                                                                // only when the primary job actually has this web.
                                                                if (information1.IsPrimary && id1 != -1)
                                                                {
                                                                    int id3 = 0;
                                                                    // user becomes null when the primary web lacks this
                                                                    // user or has no user list.
                                                                    if (tracker._agentType == AgentType.DifferentAgent)
                                                                        user = primaryCollection[id1].WebUsers?.Where(m => m.Name == id2).FirstOrDefault();
                                                                    else
                                                                        user = primaryCollection[id1].WebUsers?.Where(m => m.ID == id2).FirstOrDefault();
                                                                    // id3 repeats the search as an index; -1 covers both
                                                                    // a missing user and a null WebUsers list, so the
                                                                    // source fields are read only when user was found.
                                                                    if (tracker._agentType == AgentType.DifferentAgent)
                                                                        id3 = primaryCollection[id1].WebUsers?.FindIndex(m => m.Name == id2) ?? -1;
                                                                    else
                                                                        id3 = primaryCollection[id1].WebUsers?.FindIndex(m => m.ID == id2) ?? -1;
                                                                    if (id3 != -1)
                                                                    {
                                                                        // The source row copies the owning web's identity
                                                                        // and the user's identity so target rows can be
                                                                        // traced back to it.
                                                                        sourceUser.Url = user.Web.Url;
                                                                        sourceUser.SiteId = user.Web.ID;
                                                                        sourceUser.ServerRelativeUrl = user.Web.ServerRelativeUrl;
                                                                        sourceUser.SiteUniqueId = user.Web.uniqueId;
                                                                        sourceUser.jobId = user.Web.JobId;
                                                                        sourceUser.UserId = user.ID;
                                                                        sourceUser.UserUniqueId = user.uniqueId;
                                                                        sourceUser.UserName = user.Name;
                                                                        context.SourceSiteUsers.Add(sourceUser);
                                                                        // Saving at once persists the source row before any
                                                                        // target row in this pass refers to it.
                                                                        await context.SaveChangesAsync();
                                                                    }
                                                                }

                                                                // A fresh ComparisonDetails per job node collects
                                                                // the differences and web identity for that job's
                                                                // target row.
                                                                ComparisonDetails _compare = new ComparisonDetails();
                                                                _compare.Type = SPTreeNodeType.User;

                                                                CompareTargetUser targetUser = new CompareTargetUser();
                                                                User user1 = new User();
                                                                // Target rows come only from non-primary nodes; the
                                                                // primary node adds nothing here.
                                                                if (!information1.IsPrimary)
                                                                {
                                                                    if (tracker._agentType == AgentType.DifferentAgent)
                                                                        user1 = web3.WebUsers?.Where(m => m.Name == id2).FirstOrDefault();
                                                                    else
                                                                        user1 = web3.WebUsers?.Where(m => m.ID == id2).FirstOrDefault();
                                                                    if (tracker._agentType == AgentType.DifferentAgent)
                                                                        web3.WebUsers?.FindIndex(m => m.Name == id2);
                                                                    else
                                                                        web3.WebUsers?.FindIndex(m => m.ID == id2);

                                                                    // Differences are computed only when the primary job
                                                                    // had this web and a user was found there; user1 may
                                                                    // still be null, and whatever GetDifference returns
                                                                    // is used as is.
                                                                    if (id1 != -1 && user != null)
                                                                    {
                                                                        UserViewModel view = new UserViewModel(user);
                                                                        UserViewModel view2 = new UserViewModel(user1);
                                                                        _compare.differences = view.GetDifference(view2);
                                                                    }

                                                                    // A target row is written only when this job's web
                                                                    // has the user; a user missing on the non-primary
                                                                    // side produces no target row.
                                                                    if (user1 != null)
                                                                    {
                                                                        targetUser.Url = user1.Web.Url;
                                                                        targetUser.SiteId = user1.Web.ID;
                                                                        targetUser.ServerRelativeUrl = user1.Web.ServerRelativeUrl;
                                                                        targetUser.SiteUniqueId = user1.Web.uniqueId;
                                                                        targetUser.jobId = user1.Web.JobId;
                                                                        targetUser.UserId = user1.ID;
                                                                        targetUser.UserUniqueId = user1.uniqueId;
                                                                        targetUser.UserName = user1.Name;
                                                                        _compare.UniqueId = user1.Web.uniqueId;
                                                                        _compare.JobId = user1.Web.JobId;
                                                                        // The source link is set only when sourceUser
                                                                        // carries a non-zero uniqueId.
                                                                        if (sourceUser.uniqueId != 0)
                                                                        {
                                                                            targetUser.SourceUser = sourceUser;
                                                                        }
                                                                        // Builds a comma-separated list: differences
                                                                        // ["Title", "Email"] give "Title,Email," and the
                                                                        // trailing comma is cut below, leaving
                                                                        // "Title,Email".
                                                                        String differenceString = "";

                                                                        if(_compare.differences != null)
                                                                        foreach (var difference in _compare.differences)
                                                                        {
                                                                            differenceString += difference + ",";
                                                                        }
                                                                        // With no differences the string stays empty and
                                                                        // Difference is left unset, which also avoids a
                                                                        // Substring on an empty string.
                                                                        if (differenceString != "")
                                                                        {
                                                                            String originalString = differenceString.Substring(0, differenceString.Length - 1);
                                                                            targetUser.Difference = originalString;
                                                                        }
                                                                        // Flag is "Different" for one or more differences
                                                                        // and "Same" for an empty list; when differences is
                                                                        // null, as when no primary user was found, Flag
                                                                        // stays unset.
                                                                        if(_compare.differences != null)
                                                                        {
                                                                            if (_compare.differences.Count > 0)
                                                                                targetUser.Flag = "Different";
                                                                            else
                                                                                targetUser.Flag = "Same";
                                                                        }
                                                                        context.TargetSiteUsers.Add(targetUser);
                                                                        // Each target row is saved as soon as it is built,
                                                                        // so rows written before a later exception remain
                                                                        // stored.
                                                                        await context.SaveChangesAsync();
                                                                    }
                                                                }
                                                                index1++;
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        index++;
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any exception ends the whole load at that point; it is logged and
                            // not rethrown, so the task completes normally unless the finally
                            // block itself throws.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                        }
                    }
                    finally
                    {
                        // Flushes whatever is still pending, including the table clears when no
                        // row was ever added.
                        context.SaveChanges();
                        // Registers the User node type with the tracker after the load, whether or
                        // not it succeeded.
                        tracker.dictionarynodes.Add(SPTreeNodeType.User, "Users");
                    }
                }
            }
            #endregion
        }
        #endregion
    }
}
