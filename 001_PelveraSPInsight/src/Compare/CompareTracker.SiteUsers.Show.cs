/*
 * Builds the site-user comparison tree from the comparison database. It queries source and target
 * user rows through a SharePointContext and sorts them into added, updated, same and removed sets.
 * Only the sets chosen in the view's track-change filter are copied into one flat list of
 * CompareUserViewModel entries. That list is grouped by site key, giving one site row per site
 * from the owner's webs. Each site row gets one child row per user, with one column per job in
 * nodeInfoList. All rows go into the owner's _treeGridView; the filter, _agentType, webs,
 * nodeInfoList and image list are read from ownerTracker, and each call clears the grid first.
 */
using System;
using System.Windows;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Forms;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Compare;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteUserResultTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Exceptions are caught and logged. A failure partway through leaves the grid holding
            /// whatever rows were added before it.
            /// </summary>
            private async void LoadSiteUsersComparison()
            {
                try
                {
                    // When called from a thread other than the grid's, the method queues itself on
                    // the grid's thread through BeginInvoke and returns at once. The real load
                    // then runs there, and the first caller does not wait for it to finish.
                    if (this.ownerTracker._treeGridView.InvokeRequired)
                    {
                        this.ownerTracker._treeGridView.BeginInvoke(new Action(this.LoadSiteUsersComparison));
                        return;
                    }
                    // Clearing first means each call rebuilds the whole grid rather than appending
                    // to rows from an earlier load.
                    this.ownerTracker._treeGridView.Nodes.Clear();
                    // The comparer is used only to stop the same source user being listed twice
                    // when several target rows point to it; its matching rule is defined in
                    // CompareSiteUserComparer.
                    IEqualityComparer<CompareUserViewModel> equalityComparer = new CompareSiteUserComparer();
                    // addedUsers and removedUsers are deferred queries, so they only run when the
                    // ADDED and REMOVED loops enumerate them, and that must happen inside this
                    // using block while the context is still open.
                    using (SharePointContext context = new SharePointContext(this.ownerTracker.DBConnectionString.GetConnectionString()))
                    {
                        List<CompareTargetUser> differentUsers = new List<CompareTargetUser>();
                        List<CompareTargetUser> sameUsers = new List<CompareTargetUser>();
                        // A source user counts as added when no target user refers to it, that is,
                        // its TargetedUsers collection is empty.
                        IQueryable<CompareSourceUser> addedUsers = context.SourceSiteUsers.Where(source => source.TargetedUsers.Count == 0).Distinct();
                        // A target user counts as removed when its SourceUser's uniqueId is not
                        // among the uniqueIds of all source users, so the test runs against the
                        // whole source table, not a single site.
                        IQueryable<CompareTargetUser> removedUsers = context.TargetSiteUsers.Where(targetSiteUser => !context.SourceSiteUsers.Select(sourceSiteUser => sourceSiteUser.uniqueId).Contains(targetSiteUser.SourceUser.uniqueId)).Distinct();
                        // The Flag and null-SourceUser tests run in the database. AsEnumerable
                        // moves everything after that into memory, and Select(m => m) passes each
                        // row through unchanged.
                        IEnumerable<CompareTargetUser> differentQuery = context.TargetSiteUsers.Where(m => m.Flag == "Different" && m.SourceUser != null).AsEnumerable().Select(m => m);
                        IEnumerable<CompareTargetUser> sameQuery = context.TargetSiteUsers.Where(m => m.Flag == "Same" && m.SourceUser != null).AsEnumerable().Select(m => m);
                        // ToList runs both queries here, so differentUsers and sameUsers are
                        // loaded even when the UPDATED or SAME filter is off.
                        differentUsers = differentQuery.ToList();
                        sameUsers = sameQuery.ToList();
                        // list collects the entries in the order added, updated, same, removed,
                        // and every later step only reads it.
                        List<CompareUserViewModel> list = new List<CompareUserViewModel>();

                        // Each of the four blocks runs only if its change type is in the view's
                        // filter. With no type selected, list stays empty and the grid stays empty
                        // after the clear.
                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.ADDED))
                        {
                            foreach (CompareSourceUser sourceUser in addedUsers)
                            {
                                // Added entries leave Flag and Difference unset, so their rows are
                                // never painted red and their details carry no differences list.
                                CompareUserViewModel added = new CompareUserViewModel();
                                added.Url = sourceUser.Url;
                                added.ServerRelativeUrl = sourceUser.ServerRelativeUrl;
                                added.SiteUniqueId = sourceUser.SiteUniqueId;
                                added.SiteId = sourceUser.SiteId;
                                added.UserId = sourceUser.UserId;
                                added.UserName = sourceUser.UserName;
                                added.UserUniqueId = sourceUser.UserUniqueId;
                                added.JobId = sourceUser.jobId;
                                list.Add(added);
                            }
                        }

                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.UPDATED))
                        {
                            foreach (CompareTargetUser targetUser in differentUsers)
                            {
                                // Rows are skipped if they are null. A row whose SourceUser is
                                // null still adds its target entry, although the query above
                                // already leaves such rows out.
                                if (targetUser != null)
                                {
                                    if (targetUser.SourceUser != null)
                                    {
                                        // The source side is added before the target side, and
                                        // only once per user as judged by equalityComparer. For
                                        // example, two Different target rows that share one source
                                        // user give one source entry and two target entries.
                                        CompareUserViewModel source = new CompareUserViewModel();
                                        source.Url = targetUser.SourceUser.Url;
                                        source.ServerRelativeUrl = targetUser.SourceUser.ServerRelativeUrl;
                                        source.SiteUniqueId = targetUser.SourceUser.SiteUniqueId;
                                        source.SiteId = targetUser.SourceUser.SiteId;
                                        source.UserId = targetUser.SourceUser.UserId;
                                        source.UserName = targetUser.SourceUser.UserName;
                                        source.UserUniqueId = targetUser.SourceUser.UserUniqueId;
                                        source.JobId = targetUser.SourceUser.jobId;
                                        if (!list.Contains<CompareUserViewModel>(source, equalityComparer))
                                        {
                                            list.Add(source);
                                        }
                                    }
                                    // The target entry is always added, even when its source was
                                    // already listed. It carries Flag and Difference, which later
                                    // drive the red colouring and the differences list.
                                    CompareUserViewModel target = new CompareUserViewModel();
                                    target.Url = targetUser.Url;
                                    target.ServerRelativeUrl = targetUser.ServerRelativeUrl;
                                    target.SiteUniqueId = targetUser.SiteUniqueId;
                                    target.SiteId = targetUser.SiteId;
                                    target.UserId = targetUser.UserId;
                                    target.UserName = targetUser.UserName;
                                    target.UserUniqueId = targetUser.UserUniqueId;
                                    target.JobId = targetUser.jobId;
                                    target.Flag = targetUser.Flag;
                                    target.Difference = targetUser.Difference;
                                    list.Add(target);
                                }
                            }
                        }

                        // This block builds entries the same way as the UPDATED block. Its Flag is
                        // "Same", so these rows keep the default colour.
                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.SAME))
                        {
                            foreach (CompareTargetUser targetUser in sameUsers)
                            {
                                if (targetUser != null)
                                {
                                    if (targetUser.SourceUser != null)
                                    {
                                        CompareUserViewModel source = new CompareUserViewModel();
                                        source.Url = targetUser.SourceUser.Url;
                                        source.ServerRelativeUrl = targetUser.SourceUser.ServerRelativeUrl;
                                        source.SiteUniqueId = targetUser.SourceUser.SiteUniqueId;
                                        source.SiteId = targetUser.SourceUser.SiteId;
                                        source.UserId = targetUser.SourceUser.UserId;
                                        source.UserName = targetUser.SourceUser.UserName;
                                        source.UserUniqueId = targetUser.SourceUser.UserUniqueId;
                                        source.JobId = targetUser.SourceUser.jobId;
                                        if (!list.Contains<CompareUserViewModel>(source, equalityComparer))
                                        {
                                            list.Add(source);
                                        }
                                    }
                                    CompareUserViewModel target = new CompareUserViewModel();
                                    target.Url = targetUser.Url;
                                    target.ServerRelativeUrl = targetUser.ServerRelativeUrl;
                                    target.SiteUniqueId = targetUser.SiteUniqueId;
                                    target.SiteId = targetUser.SiteId;
                                    target.UserId = targetUser.UserId;
                                    target.UserName = targetUser.UserName;
                                    target.UserUniqueId = targetUser.UserUniqueId;
                                    target.JobId = targetUser.jobId;
                                    target.Flag = targetUser.Flag;
                                    target.Difference = targetUser.Difference;
                                    list.Add(target);
                                }
                            }
                        }

                        if (this.ownerTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.REMOVED))
                        {
                            // Removed users have no matching source, so only the target entry is
                            // added. It still keeps its Flag and Difference values.
                            foreach (CompareTargetUser targetUser in removedUsers)
                            {
                                CompareUserViewModel removed = new CompareUserViewModel();
                                removed.Url = targetUser.Url;
                                removed.ServerRelativeUrl = targetUser.ServerRelativeUrl;
                                removed.SiteUniqueId = targetUser.SiteUniqueId;
                                removed.SiteId = targetUser.SiteId;
                                removed.UserId = targetUser.UserId;
                                removed.UserName = targetUser.UserName;
                                removed.UserUniqueId = targetUser.UserUniqueId;
                                removed.JobId = targetUser.jobId;
                                removed.Flag = targetUser.Flag;
                                removed.Difference = targetUser.Difference;
                                list.Add(removed);
                            }
                        }

                        // Sites are keyed by ServerRelativeUrl when _agentType is DifferentAgent, and
                        // by SiteId otherwise. The web lookup below must use the same key, or a
                        // site gets a row with no web in it.
                        List<string> strs = new List<string>();
                        // Each entry adds its site key here, so a site with many users appears
                        // many times before the HashSet below reduces the keys.
                        foreach (CompareUserViewModel user in list)
                        {
                            if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                            {
                                strs.Add(user.ServerRelativeUrl);
                            }
                            else
                            {
                                strs.Add(user.SiteId);
                            }
                        }
                        // The set holds one key per site, so each site gets exactly one row
                        // however many users it has.
                        HashSet<string> sites = new HashSet<string>(strs);

                        foreach (string site in sites)
                        {
                            List<Web> webs = new List<Web>();
                            if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                            {
                                // A site key with no matching web leaves webs empty. The site row
                                // is then added but stays blank, with no user children.
                                webs = this.ownerTracker.compareDataModelWebs.Where(source => source.ServerRelativeUrl.Equals(site)).AsEnumerable().ToList();
                            }
                            else
                            {
                                webs = this.ownerTracker.compareDataModelWebs.Where(source => source.ID.Equals(site)).AsEnumerable().ToList();
                            }

                            TreeGridNode siteNode = null;
                            // When the grid needs another thread, the row is created through the
                            // WPF application dispatcher. The await waits for that operation so
                            // siteNode is set before the webs loop uses it.
                            if (this.ownerTracker._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => { siteNode = this.ownerTracker._treeGridView.Nodes.Add(""); }), new object[0]);
                            }
                            else
                            {
                                siteNode = this.ownerTracker._treeGridView.Nodes.Add("");
                            }

                            foreach (Web web in webs)
                            {
                                // num is reset for every web, so each web walks the job columns
                                // again from the first one.
                                int num = 0;
                                // The site row uses the same rule: one column per entry of nodeInfoList,
                                // with num counting every job. A web fills only the column whose
                                // JobId matches its own.
                                foreach (SPTreeNodeInformation spTreeNodeInformation in this.ownerTracker.nodeInfoList)
                                {
                                    // Only the column whose job matches this web is filled. For
                                    // example, with three jobs and a web from the second job, only
                                    // column 1 gets the URL.
                                    if (web.JobId == spTreeNodeInformation.JobId)
                                    {
                                        string url = web.Url;
                                        // The site image is set each time a matching job is found,
                                        // which leaves the same image on the row.
                                        siteNode.Image = this.ownerTracker._imageList.Images["site"];
                                        DataGridViewCell siteCell = siteNode.Cells[num];
                                        siteCell.Value = url;
                                        // User rows are built only when the matching web has a
                                        // non-null WebContentTypes. Otherwise the site cell is
                                        // filled but the site has no user children.
                                        if (web.WebContentTypes != null)
                                        {
                                            // The keys come from every entry in list, across all
                                            // sites. The filters further down then keep only this
                                            // site's entries for each key.
                                            List<string> userKeys = new List<string>();
                                            foreach (CompareUserViewModel user in list)
                                            {
                                                if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                                                {
                                                    userKeys.Add(user.UserName);
                                                }
                                                else
                                                {
                                                    userKeys.Add(user.UserId);
                                                }
                                            }
                                            // The set leaves one key per user, so each user gets
                                            // at most one row under a site, whatever the number of
                                            // jobs or categories it appears in.
                                            HashSet<string> siteUsers = new HashSet<string>(userKeys);

                                            foreach (string siteUser in siteUsers)
                                            {
                                                List<ComparisonDetails> comparisonDetails = new List<ComparisonDetails>();
                                                // Only the first web of the site builds user rows,
                                                // and only inside the one job column that matches
                                                // it. This way the users under a site are added
                                                // once, not once per web.
                                                if (web != webs[0])
                                                {
                                                    continue;
                                                }
                                                // num1 is the user row's column index. It starts at
                                                // zero for each user and counts jobs in nodeInfoList
                                                // order.
                                                int num1 = 0;
                                                List<CompareUserViewModel> compareUserViewModels = new List<CompareUserViewModel>();
                                                // With DifferentAgent, entries are matched by
                                                // UserName, so users with the same name from
                                                // different jobs share a row. Only this site's
                                                // entries are matched, by the same site key.
                                                if (this.ownerTracker._agentType == AgentType.DifferentAgent)
                                                {
                                                    compareUserViewModels = list.Where(source => source.UserName.Equals(siteUser) && source.ServerRelativeUrl == site).ToList();
                                                }
                                                else
                                                {
                                                    compareUserViewModels = list.Where(source => source.UserId.Equals(siteUser) && source.SiteId == site).ToList();
                                                }
                                                // A key that belongs only to other sites matches
                                                // nothing here and is skipped without adding an
                                                // empty row.
                                                if (compareUserViewModels.Count <= 0)
                                                {
                                                    continue;
                                                }

                                                TreeGridNode siteUserRow = null;
                                                if (this.ownerTracker._treeGridView.InvokeRequired)
                                                {
                                                    // This uses the same dispatcher path as the site
                                                    // row, so siteUserRow is set before its cells are
                                                    // filled below.
                                                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => { siteUserRow = siteNode.Nodes.Add(""); }), new object[0]);
                                                }
                                                else
                                                {
                                                    siteUserRow = siteNode.Nodes.Add("");
                                                }

                                                // The user row has one column per job, in the order
                                                // of nodeInfoList. num1 moves on once per job whether or not
                                                // that job has the user, so a job without this user
                                                // leaves its column empty instead of shifting later
                                                // jobs left.
                                                foreach (SPTreeNodeInformation jobNode in this.ownerTracker.nodeInfoList)
                                                {
                                                    foreach (CompareUserViewModel compareUserViewModel in compareUserViewModels)
                                                    {
                                                        // Only entries from this job fill this column;
                                                        // entries from other jobs wait for their own column.
                                                        if (compareUserViewModel.JobId != jobNode.JobId)
                                                        {
                                                            continue;
                                                        }
                                                        ComparisonDetails comparisonDetail = new ComparisonDetails();
                                                        comparisonDetail.Type = SPTreeNodeType.USERITEMDETAIL;
                                                        comparisonDetail.UniqueId = compareUserViewModel.UserUniqueId;
                                                        comparisonDetail.JobId = compareUserViewModel.JobId;
                                                        if (compareUserViewModel.Difference != null)
                                                        {
                                                            // Difference is split on commas into a list, so
                                                            // "a,b" gives ["a","b"]. Empty parts between commas
                                                            // are kept.
                                                            comparisonDetail.differences = compareUserViewModel.Difference.Split(new char[] { ',' }).ToList<string>();
                                                        }
                                                        // Every matching entry adds one detail. A user with
                                                        // both a source and a target entry in the same job
                                                        // therefore gets two details for that job.
                                                        comparisonDetails.Add(comparisonDetail);
                                                        string str1 = compareUserViewModel.UserName;
                                                        // When several entries share this job, each one
                                                        // writes the same cell in turn, so the last entry's
                                                        // UserName is the one shown.
                                                        DataGridViewCell dataGridViewCell = siteUserRow.Cells[num1];
                                                        siteUserRow.Image = this.ownerTracker._imageList.Images["USERS.GIF"];
                                                        dataGridViewCell.Value = str1;
                                                        // One Different entry in any job turns the whole row
                                                        // red, and nothing in this loop resets the colour
                                                        // for later entries.
                                                        if (compareUserViewModel.Flag == "Different")
                                                        {
                                                            siteUserRow.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                        }
                                                    }
                                                    // The cell's image is shown only when a job wrote a
                                                    // value into this column, so empty columns show no
                                                    // icon.
                                                    TreeGridCell treeGridCell = siteUserRow.Cells[num1] as TreeGridCell;
                                                    if (treeGridCell.Value != null && treeGridCell.Value != (object)"")
                                                    {
                                                        treeGridCell.ImageVisible = true;
                                                    }
                                                    else
                                                    {
                                                        treeGridCell.ImageVisible = false;
                                                    }
                                                    // num1 advances once per job even if no entry
                                                    // matched, so the columns stay lined up with the
                                                    // jobs.
                                                    num1++;
                                                }
                                                // The details are sorted by JobId before being
                                                // stored in Tag, so readers of Tag see them in job
                                                // order, not nodeInfoList order.
                                                comparisonDetails = comparisonDetails.OrderBy(m => m.JobId).ToList();
                                                siteUserRow.Tag = comparisonDetails;
                                            }
                                        }
                                    }
                                    // This runs for every job column, including columns this web
                                    // did not fill, so the icon shows only where some web wrote a
                                    // URL.
                                    TreeGridCell current = siteNode.Cells[num] as TreeGridCell;
                                    if (current.Value != null && current.Value != (object)"")
                                    {
                                        current.ImageVisible = true;
                                    }
                                    else
                                    {
                                        current.ImageVisible = false;
                                    }
                                    // num advances once per job, in step with num1 on the user
                                    // rows, so site columns and user columns line up.
                                    num++;
                                }
                            }
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    // The exception is only logged and not rethrown, so the caller is never told
                    // that the load failed.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeTrackerForm", "LoadSiteUsersComparison()", ex);
                }
            }
        }
    }
}
