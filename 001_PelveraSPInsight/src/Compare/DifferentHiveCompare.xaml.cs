/*
 * Fills the owner's tree grid for the different-hive compare view from comparison data saved in
 * the database, as one part of the nested DifferentHiveTracker. The method reads state held by the
 * owning CompareTracker: the connection string, the selected track-changes types, the agent type,
 * the loaded webs in compareDataModelWebs, the compare pairs in nodeInfoList and the image list.
 * Data moves from database queries into one flat list of CompareGroupViewModel rows, then into
 * site nodes keyed by URL or site id, then into group child rows. Grid columns follow the order of
 * nodeInfoList, so that list and compareDataModelWebs must be filled before the grid is loaded.
 */
namespace Pelvera.SPInsight.Compare
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Core.Compare;
    using Pelvera.SPInsight.Core.Compare.DataModels;
    using Pelvera.SPInsight.Core.Compare.ViewModels;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.SPInsight.UserControls.Advanced;
    using Pelvera.Windows.Application.Logging;

    public partial class CompareTracker : IDisposable
    {
        internal partial class DifferentHiveTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Rebuilds the different-hive tree grid from saved comparison rows. Rows are gathered
            /// per change type selected in the track-changes filter, then grouped by site and by
            /// group. Each site node gets one cell per compare pair, and each group row carries its
            /// ComparisonDetails, ordered by JobId, in its Tag. Any exception is only logged, so a
            /// failure leaves the grid partly filled or empty, with no message.
            /// </summary>
            public async void LoadTrackerData()
            {
                // The try covers the whole method, including the awaited dispatcher calls, so a
                // failure while adding nodes is caught here as well.
                try
                {
                    // When called from a thread that does not own the grid, the call is posted
                    // back to the grid's thread and this call returns at once, without waiting for
                    // the grid to load.
                    if (owner._treeGridView.InvokeRequired)
                    {
                        owner._treeGridView.BeginInvoke(new Action(this.LoadTrackerData));
                        return;
                    }
                    // Existing nodes are removed first, so calling this again after the filter
                    // changes rebuilds the grid and does not add a second copy of each site.
                    owner._treeGridView.Nodes.Clear();
                    // The comparer keeps a source-side group row from being added twice when
                    // several target rows point to the same source group.
                    var comparer = new CompareSiteGroupComparer();
                    // The sourceGroup and targetGroup queries are deferred, so they run only when
                    // their loops below enumerate them, which happens before this context is
                    // disposed.
                    using (var context = new SharePointContext(owner.DBConnectionString.GetConnectionString()))
                    {
                        List<CompareTargetGroup> newAllCompareTargetGroup = new List<CompareTargetGroup>();
                        List<CompareTargetGroup> uniquetargetGroup = new List<CompareTargetGroup>();

                        // Source groups with no targeted group count as deleted groups and are
                        // used only when the DeletedGroup filter is on.
                        var sourceGroup = context.SourceSiteGroups.Where(source => source.TargetedSiteGroups.Count == 0).Distinct();
                        // Target groups whose source group's uniqueId matches no source group
                        // count as new groups and are used only when the New filter is on.
                        var targetGroup = context.TargetSiteGroups.Where(targetSiteGroup => !context.SourceSiteGroups.Select(sourceSiteGroup => sourceSiteGroup.uniqueId).Contains(targetSiteGroup.SourceSiteGroup.uniqueId))
                            .Distinct();

                        // The Flag and null-source filters run in the query, and the rows are then
                        // read into memory; Flag "Different" marks a matched group whose
                        // properties differ.
                        var sampleData = context.TargetSiteGroups.Where(m => m.Flag == "Different" && m.SourceSiteGroup != null).AsEnumerable().Select(m => m);
                        // Flag "Same" marks a matched group with no differences.
                        var sample = context.TargetSiteGroups.Where(m => m.Flag == "Same" && m.SourceSiteGroup != null).AsEnumerable().Select(m => m);

                        newAllCompareTargetGroup = sampleData.ToList();
                        uniquetargetGroup = sample.ToList();

                        var siteGroupRows = new List<CompareGroupViewModel>();
                        // Each block below adds rows only for a change type that is in the
                        // track-changes filter, so an empty filter leaves siteGroupRows empty and
                        // the grid with no nodes.
                        if (owner._treelistView._trackChangesType.Contains(ShowTrackChangesType.DeletedGroup))
                        {
                            foreach (var data in sourceGroup)
                            {
                                // Rows for deleted groups get no Flag or Difference, so their
                                // group row is never painted red and their ComparisonDetails has
                                // no differences list.
                                var viewModel = new CompareGroupViewModel
                                {
                                    Url = data.Url,
                                    ServerRelativeUrl = data.ServerRelativeUrl,
                                    SiteUniqueId = data.SiteUniqueId,
                                    SiteId = data.SiteId,
                                    SiteGroupId = data.SiteGroupId,
                                    SiteGroupName = data.SiteGroupName,
                                    SiteGroupUniqueId = data.SiteGroupUniqueId,
                                    JobId = data.jobId,
                                };
                                siteGroupRows.Add(viewModel);
                            }
                        }

                        if (owner._treelistView._trackChangesType.Contains(ShowTrackChangesType.MatchDifference))
                        {
                            // Each matched pair gives up to two rows: the source group, added
                            // once, and the target group, which carries the Flag and Difference
                            // text.
                            foreach (var diff in newAllCompareTargetGroup)
                            {
                                if (diff != null)
                                {
                                    if (diff.SourceSiteGroup != null)
                                    {
                                        var viewModel = new CompareGroupViewModel
                                        {
                                            Url = diff.SourceSiteGroup.Url,
                                            ServerRelativeUrl = diff.SourceSiteGroup.ServerRelativeUrl,
                                            SiteUniqueId = diff.SourceSiteGroup.SiteUniqueId,
                                            SiteId = diff.SourceSiteGroup.SiteId,
                                            SiteGroupId = diff.SourceSiteGroup.SiteGroupId,
                                            SiteGroupName = diff.SourceSiteGroup.SiteGroupName,
                                            SiteGroupUniqueId = diff.SourceSiteGroup.SiteGroupUniqueId,
                                            JobId = diff.SourceSiteGroup.jobId
                                        };
                                        // Contains checks against every row added so far,
                                        // including deleted-group rows and earlier target rows.
                                        // For example, with two "Different" target rows that share
                                        // one source group, the first target adds two rows and the
                                        // second adds only its own row, as long as the comparer
                                        // treats the two source rows as equal.
                                        if (!siteGroupRows.Contains(viewModel, comparer))
                                        {
                                            siteGroupRows.Add(viewModel);
                                        }
                                    }
                                    // The target row is always added, with no duplicate check, so
                                    // every matched target appears once per query result.
                                    var sourceViewModel = new CompareGroupViewModel
                                    {
                                        Url = diff.Url,
                                        ServerRelativeUrl = diff.ServerRelativeUrl,
                                        SiteUniqueId = diff.SiteUniqueId,
                                        SiteId = diff.SiteId,
                                        SiteGroupId = diff.SiteGroupId,
                                        SiteGroupName = diff.SiteGroupName,
                                        SiteGroupUniqueId = diff.SiteGroupUniqueId,
                                        JobId = diff.jobId,
                                        Flag = diff.Flag,
                                        Difference = diff.Difference
                                    };
                                    siteGroupRows.Add(sourceViewModel);
                                }
                            }
                        }

                        if (owner._treelistView._trackChangesType.Contains(ShowTrackChangesType.MatchNoDifference))
                        {
                            // This works the same as the MatchDifference block, so a source group
                            // matched by both "Different" and "Same" targets still gets a single
                            // source row.
                            foreach (var data in uniquetargetGroup)
                            {
                                if (data != null)
                                {
                                    if (data.SourceSiteGroup != null)
                                    {
                                        var viewModel = new CompareGroupViewModel
                                        {
                                            Url = data.SourceSiteGroup.Url,
                                            ServerRelativeUrl = data.SourceSiteGroup.ServerRelativeUrl,
                                            SiteUniqueId = data.SourceSiteGroup.SiteUniqueId,
                                            SiteId = data.SourceSiteGroup.SiteId,
                                            SiteGroupId = data.SourceSiteGroup.SiteGroupId,
                                            SiteGroupName = data.SourceSiteGroup.SiteGroupName,
                                            SiteGroupUniqueId = data.SourceSiteGroup.SiteGroupUniqueId,
                                            JobId = data.SourceSiteGroup.jobId,
                                        };
                                        if (!siteGroupRows.Contains(viewModel, comparer))
                                        {
                                            siteGroupRows.Add(viewModel);
                                        }
                                    }

                                    var targetViewModel = new CompareGroupViewModel
                                    {
                                        Url = data.Url,
                                        ServerRelativeUrl = data.ServerRelativeUrl,
                                        SiteUniqueId = data.SiteUniqueId,
                                        SiteId = data.SiteId,
                                        SiteGroupId = data.SiteGroupId,
                                        SiteGroupName = data.SiteGroupName,
                                        SiteGroupUniqueId = data.SiteGroupUniqueId,
                                        JobId = data.jobId,
                                        Flag = data.Flag,
                                        Difference = data.Difference
                                    };
                                    siteGroupRows.Add(targetViewModel);
                                }
                            }
                        }

                        if (owner._treelistView._trackChangesType.Contains(ShowTrackChangesType.New))
                        {
                            // New groups exist only on the target side, so only the target row is
                            // added.
                            foreach (var data in targetGroup)
                            {
                                var viewModel = new CompareGroupViewModel
                                {
                                    Url = data.Url,
                                    ServerRelativeUrl = data.ServerRelativeUrl,
                                    SiteUniqueId = data.SiteUniqueId,
                                    SiteId = data.SiteId,
                                    SiteGroupId = data.SiteGroupId,
                                    SiteGroupName = data.SiteGroupName,
                                    SiteGroupUniqueId = data.SiteGroupUniqueId,
                                    JobId = data.jobId,
                                    Flag = data.Flag,
                                    Difference = data.Difference
                                };
                                siteGroupRows.Add(viewModel);
                            }
                        }

                        // The site key is ServerRelativeUrl for DifferentAgent and SiteId for
                        // other agent types. The same choice is made again when webs and group
                        // rows are matched, so these three places must stay the same.
                        List<string> nodelist = new List<string>();
                        foreach (var siteNode in siteGroupRows)
                        {
                            if (owner._agentType == AgentType.DifferentAgent)
                            {
                                nodelist.Add(siteNode.ServerRelativeUrl);
                            }

                            else
                            {
                                nodelist.Add(siteNode.SiteId);
                            }
                        }
                        // The set keeps one key per site, so each site appears as one top-level
                        // node however many groups it has.
                        HashSet<string> newSiteNodeList = new HashSet<string>(nodelist);

                        // The site node itself gets no text here. It is labelled later, per
                        // compare pair, from the matching webs.
                        foreach (var site in newSiteNodeList)
                        {
                            TreeGridNode siteNode = null;
                            List<Web> hives = new List<Web>();
                            if (owner._agentType == AgentType.DifferentAgent)
                            {
                                // The webs for this site are found by the same key type, compared
                                // against each loaded web's ServerRelativeUrl or ID.
                                hives = owner.compareDataModelWebs.Where(m => site.ToString() == m.ServerRelativeUrl)
                                    .AsEnumerable().ToList();
                            }
                            else
                            {
                                hives = owner.compareDataModelWebs.Where(m => site.ToString() == m.ID)
                                    .AsEnumerable().ToList();
                            }

                            // The node is added on the dispatcher thread when the grid needs it.
                            // Awaiting the dispatcher operation makes sure siteNode is set before
                            // the loop below uses it.
                            if (owner._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(delegate ()
                                {
                                    siteNode = owner._treeGridView.Nodes.Add("");
                                }));
                            }
                            else
                            {
                                siteNode = owner._treeGridView.Nodes.Add("");
                            }

                            // If no loaded web matches the key, the loop does not run and the site
                            // stays as a blank top-level node with no group rows.
                            foreach (var web in hives)
                            {
                                // The column index is reset for each web, so every web walks the
                                // compare pairs from column 0 again.
                                int newSiteCounter = 0;

                                var webtrackerProperty = owner.nodeInfoList;
                                // Each entry in nodeInfoList is one grid column. The index moves
                                // on for every entry, whether or not it matches, so a web writes
                                // its Url only into the column of its own JobId. For example, with
                                // pairs of job A and job B, a web from job B leaves column 0 alone
                                // and fills column 1.
                                foreach (var site_node in webtrackerProperty)
                                {
                                    if (web.JobId == site_node.JobId)
                                    {
                                        var siteValue = web.Url;
                                        siteNode.Image = owner._imageList.Images["site"];
                                        var headerCell = siteNode.Cells[newSiteCounter];
                                        headerCell.Value = siteValue;


                                        // Group rows are built only when the matching web has
                                        // WebGroups set. Their content comes from siteGroupRows,
                                        // not from WebGroups.
                                        if (web.WebGroups != null)
                                        {
                                            List<string> nodeList = new List<string>();
                                            // The same agent-type switch picks the group key:
                                            // SiteGroupName for DifferentAgent and SiteGroupId for
                                            // other agent types.
                                            foreach (var siteNodee in siteGroupRows.Where(m => (owner._agentType == AgentType.DifferentAgent ? m.ServerRelativeUrl : m.SiteId) == site))
                                            {
                                                if (owner._agentType == AgentType.DifferentAgent)
                                                { nodeList.Add(siteNodee.SiteGroupName); }
                                                else { nodeList.Add(siteNodee.SiteGroupId); }

                                            }

                                            // Keys are taken only from this site's rows, so each
                                            // site node gets rows only for its own groups.
                                            HashSet<string> newSiteNodeLists = new HashSet<string>(nodeList);

                                            foreach (var column in newSiteNodeLists)
                                            {
                                                // A new list is made for each group key, so each
                                                // group row's Tag holds only the details of that
                                                // group.
                                                List<ComparisonDetails> compareDetails = new List<ComparisonDetails>();
                                                // Group rows are built only during the pass for the
                                                // first web in hives. A site with webs from several
                                                // jobs therefore gets one set of group rows rather
                                                // than one set per web.
                                                if (web != hives[0])
                                                {
                                                    continue;
                                                }

                                                // This counter does the same job for group cells
                                                // that newSiteCounter does for site cells: it walks
                                                // nodeInfoList, so each group cell lines up with its
                                                // compare pair's column.
                                                int siteCounter = 0;
                                                List<CompareGroupViewModel> userMembershipFlag = new List<CompareGroupViewModel>();
                                                if (owner._agentType == AgentType.DifferentAgent)
                                                {

                                                    // The rows are filtered by group key and site key
                                                    // together, so two sites that share a group name or
                                                    // id keep separate group rows.
                                                    userMembershipFlag = siteGroupRows.Where(m => m.SiteGroupName == column.ToString() && m.ServerRelativeUrl == site).ToList();
                                                }
                                                else
                                                {
                                                    userMembershipFlag = siteGroupRows.Where(m => m.SiteGroupId == column.ToString() && m.SiteId == site).ToList();
                                                }

                                                // A row is added only when at least one flat row
                                                // matches; an empty match adds no empty group row.
                                                if (userMembershipFlag.Count > 0)
                                                {
                                                    TreeGridNode siteGrouprow = null;
                                                    if (owner._treeGridView.InvokeRequired)
                                                    {
                                                        await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(delegate ()
                                                        {
                                                            siteGrouprow = siteNode.Nodes.Add("");
                                                        }));
                                                    }
                                                    else
                                                    {
                                                        siteGrouprow = siteNode.Nodes.Add("");
                                                    }

                                                    // The outer loop over compare pairs sets the column,
                                                    // and the inner loop writes every row from that
                                                    // pair's job into it. If two rows share a JobId, the
                                                    // later name overwrites the cell, but both still add
                                                    // ComparisonDetails.
                                                    foreach (var compareProperty in owner.nodeInfoList)
                                                    {
                                                        foreach (var user in userMembershipFlag)
                                                        {
                                                            if (user.JobId == compareProperty.JobId)
                                                            {
                                                                // One ComparisonDetails is recorded per matching
                                                                // row. These are gathered into the row's Tag, which
                                                                // other code reads to show the details of the
                                                                // selected group.
                                                                var compareDetail = new ComparisonDetails
                                                                {
                                                                    Type = SPTreeNodeType.SiteGroup,
                                                                    UniqueId = user.SiteGroupUniqueId
                                                                };
                                                                compareDetail.JobId = user.JobId;
                                                                if (user.Difference != null)
                                                                {
                                                                    // The Difference text is split on commas, so
                                                                    // "Owner,Description" becomes a list of two entries.
                                                                    // When it is null, differences is left unset.
                                                                    compareDetail.differences = user.Difference.Split(',').ToList();
                                                                }
                                                                compareDetails.Add(compareDetail);
                                                                var webValue = user.SiteGroupName;
                                                                var groupHeaderCell = siteGrouprow.Cells[siteCounter];
                                                                siteGrouprow.Image = owner._imageList.Images["groups"];
                                                                groupHeaderCell.Value = webValue;

                                                                // A single "Different" row in any column paints the
                                                                // whole group row red, because the colour is set on
                                                                // the row's default style and not on one cell.
                                                                if (user.Flag == "Different")
                                                                {
                                                                    siteGrouprow.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                                }
                                                            }

                                                        }

                                                        // The group icon is shown only in cells that got a
                                                        // group name, so columns for jobs without this group
                                                        // stay blank and have no icon.
                                                        var groupCell = siteGrouprow.Cells[siteCounter] as TreeGridCell;
                                                        if (groupCell.Value != null && groupCell.Value != "")
                                                        {
                                                            groupCell.ImageVisible = true;
                                                        }
                                                        else
                                                        {
                                                            groupCell.ImageVisible = false;
                                                        }

                                                        siteCounter++;
                                                    }

                                                    // Sorting by JobId makes the order of the Tag list
                                                    // independent of the order of nodeInfoList and of
                                                    // the order in which rows were added.
                                                    compareDetails = compareDetails.OrderBy(m => m.JobId).ToList();
                                                    siteGrouprow.Tag = compareDetails;
                                                }
                                            }
                                        }
                                    }

                                    // This runs for every column on each web's pass, so the icon
                                    // also tracks values written into that column by earlier webs
                                    // of the same site.
                                    var siteCell = siteNode.Cells[newSiteCounter] as TreeGridCell;
                                    if (siteCell.Value != null && siteCell.Value != "")
                                    {
                                        siteCell.ImageVisible = true;
                                    }
                                    else
                                    {
                                        siteCell.ImageVisible = false;
                                    }

                                    newSiteCounter++;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeTrackerForm", "LoadTrackerData()", ex);
                }

            }
        }
    }
}
