/*
 * Builds the list-template comparison tree in the form's tree grid from compare results read
 * through a SharePointContext. ListTempalateCompareInDatabase loads source and target list
 * template rows and turns the groups chosen by the form's track-changes filter into
 * CompareListTemplateViewModel items. It then groups those items by site, using the
 * server-relative URL or the site ID depending on the agent type, and adds one site node per
 * group. Under each site node it adds one row per template name, with one column per entry in
 * parentFrm.nodeInfoList, matched by job ID. Each template row's Tag holds its ComparisonDetails,
 * sorted by job ID.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Timers;
using System.Data.Entity;
using System.Windows;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>
        /// List template tracker
        /// </summary>
        internal partial class ListTemplateTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Compare Details of All Source and Target
            /// </summary>
            public async void ListTempalateCompareInDatabase()
            {
                // Any exception is caught below, including one thrown after an await, and is only
                // logged, so the grid can be left partly built.
                try
                {
                    // The grid is touched only on its own thread. A call from another thread
                    // queues this same method there with BeginInvoke and returns at once, so that
                    // caller does not wait for the tree.
                    if (parentFrm._treeGridView.InvokeRequired)
                    {
                        parentFrm._treeGridView.BeginInvoke(new Action(this.ListTempalateCompareInDatabase));
                        return;
                    }
                    // Clearing first makes each call rebuild the tree from scratch, so calling it
                    // twice does not duplicate nodes.
                    parentFrm._treeGridView.Nodes.Clear();
                    // The comparer decides whether a source template is already in the list, so a
                    // source shared by several target rows is added once.
                    CompareListTemplateComparer comparer = new CompareListTemplateComparer();
                    // The context is disposed at the end of this block. The two deferred queries
                    // below are enumerated inside it, in the Missing and Right loops, and have to
                    // stay inside.
                    using (SharePointContext context = new SharePointContext(parentFrm.DBConnectionString.GetConnectionString()))
                    {
                        List<CompareTargetListTemplate> differentTargetListTemplates = new List<CompareTargetListTemplate>();
                        List<CompareTargetListTemplate> sameTargetListTemplates = new List<CompareTargetListTemplate>();
                        // Source templates that no target template points back to; these are the
                        // items shown under the Missing filter.
                        var sourceListTemplates = context.SourceSiteListTemplates.Where(source => source.TargetedListTemplates.Count == 0).Distinct();
                        // Target templates whose linked source's uniqueId is not among the source
                        // templates' uniqueIds; these are shown under the Right filter.
                        var differentTargetListTemplateslookup = context.TargetSiteListTemplates.Where(targetListTemplate => 
                            !context.SourceSiteListTemplates.Select(sourceListTemplate => sourceListTemplate.uniqueId)
                            .Contains(targetListTemplate.SourceListTemplate.uniqueId)).Distinct();
                        // The Flag and non-null source filters are placed before AsEnumerable, so
                        // they are part of the database query; ToList below loads the matching
                        // rows.
                        var differentTargetListTemplatesQuery = (from m in context.TargetSiteListTemplates.Where(m => m.Flag == "Different" && m.SourceListTemplate != null).AsEnumerable() select m);
                        var sameTargetListTemplatesQuery = (from m in context.TargetSiteListTemplates.Where(m => m.Flag == "Same" && m.SourceListTemplate != null).AsEnumerable() select m);
                        differentTargetListTemplates = differentTargetListTemplatesQuery.ToList();
                        sameTargetListTemplates = sameTargetListTemplatesQuery.ToList();
                        List<CompareListTemplateViewModel> compareListTemplates = new List<CompareListTemplateViewModel>();
                        // Each filter flag appends its own group, in the order Missing, Left,
                        // Same, Right. With no flag set the list stays empty, so no site node is
                        // added.
                        if (parentFrm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Missing))
                        {
                            // Missing items get no Flag or Difference, so they are never shown in
                            // red and their ComparisonDetails get no differences list.
                            foreach (var sourceListTemplate in sourceListTemplates)
                            {
                                CompareListTemplateViewModel compareListTemplate = new CompareListTemplateViewModel();
                                compareListTemplate.Url = sourceListTemplate.Url;
                                compareListTemplate.ServerRelativeUrl = sourceListTemplate.ServerRelativeUrl;
                                compareListTemplate.SiteUniqueId = sourceListTemplate.SiteUniqueId;
                                compareListTemplate.SiteId = sourceListTemplate.SiteId;
                                compareListTemplate.ListTemplateName = sourceListTemplate.ListTemplateName;
                                compareListTemplate.ListTemplateUniqueId = sourceListTemplate.ListTemplateUniqueId;
                                compareListTemplate.JobId = sourceListTemplate.jobId;
                                compareListTemplates.Add(compareListTemplate);
                            }
                        }
                        if (parentFrm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Left))
                        {
                            // For each Different target, its source counterpart is added before
                            // the target itself, so both jobs have an entry to fill their columns
                            // in the template row.
                            foreach (CompareTargetListTemplate targetListTemplate in differentTargetListTemplates)
                            {
                                if (targetListTemplate != null)
                                {
                                    if (targetListTemplate.SourceListTemplate != null)
                                    {
                                        CompareListTemplateViewModel compareListTemplateSource = new CompareListTemplateViewModel();
                                        compareListTemplateSource.Url = targetListTemplate.SourceListTemplate.Url;
                                        compareListTemplateSource.ServerRelativeUrl = targetListTemplate.SourceListTemplate.ServerRelativeUrl;
                                        compareListTemplateSource.SiteUniqueId = targetListTemplate.SourceListTemplate.SiteUniqueId;
                                        compareListTemplateSource.SiteId = targetListTemplate.SourceListTemplate.SiteId;
                                        compareListTemplateSource.ListTemplateName = targetListTemplate.SourceListTemplate.ListTemplateName;
                                        compareListTemplateSource.ListTemplateUniqueId = targetListTemplate.SourceListTemplate.ListTemplateUniqueId;
                                        compareListTemplateSource.JobId = targetListTemplate.SourceListTemplate.jobId;
                                        // Example: two Different targets linked to the same source
                                        // add that source once and each target once, three items
                                        // in all.
                                        if (!compareListTemplates.Contains(compareListTemplateSource, comparer))
                                        {
                                            compareListTemplates.Add(compareListTemplateSource);
                                        }
                                    }

                                    // The target entry is always added, without the comparer
                                    // check, and it keeps Flag and Difference for the red style
                                    // and the detail list.
                                    CompareListTemplateViewModel compareListTemplate = new CompareListTemplateViewModel();
                                    compareListTemplate.Url = targetListTemplate.Url;
                                    compareListTemplate.ServerRelativeUrl = targetListTemplate.ServerRelativeUrl;
                                    compareListTemplate.SiteUniqueId = targetListTemplate.SiteUniqueId;
                                    compareListTemplate.SiteId = targetListTemplate.SiteId;
                                    compareListTemplate.ListTemplateName = targetListTemplate.ListTemplateName;
                                    compareListTemplate.ListTemplateUniqueId = targetListTemplate.ListTemplateUniqueId;
                                    compareListTemplate.JobId = targetListTemplate.jobId;
                                    compareListTemplate.Flag = targetListTemplate.Flag;
                                    compareListTemplate.Difference = targetListTemplate.Difference;
                                    compareListTemplates.Add(compareListTemplate);
                                }
                            }
                        }
                        // This pass mirrors the Left pass, but its items carry Flag "Same", which
                        // never triggers the red style.
                        if (parentFrm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Same))
                        {
                            foreach (var targetListTemplate in sameTargetListTemplates)
                            {
                                if (targetListTemplate != null)
                                {
                                    if (targetListTemplate.SourceListTemplate != null)
                                    {
                                        CompareListTemplateViewModel compareListTemplateSource = new CompareListTemplateViewModel();
                                        compareListTemplateSource.Url = targetListTemplate.SourceListTemplate.Url;
                                        compareListTemplateSource.ServerRelativeUrl = targetListTemplate.SourceListTemplate.ServerRelativeUrl;
                                        compareListTemplateSource.SiteUniqueId = targetListTemplate.SourceListTemplate.SiteUniqueId;
                                        compareListTemplateSource.SiteId = targetListTemplate.SourceListTemplate.SiteId;
                                        compareListTemplateSource.ListTemplateName = targetListTemplate.SourceListTemplate.ListTemplateName;
                                        compareListTemplateSource.ListTemplateUniqueId = targetListTemplate.SourceListTemplate.ListTemplateUniqueId;
                                        compareListTemplateSource.JobId = targetListTemplate.SourceListTemplate.jobId;
                                        if (!compareListTemplates.Contains(compareListTemplateSource, comparer))
                                        {
                                            compareListTemplates.Add(compareListTemplateSource);
                                        }
                                    }

                                    CompareListTemplateViewModel compareListTemplate = new CompareListTemplateViewModel();
                                    compareListTemplate.Url = targetListTemplate.Url;
                                    compareListTemplate.ServerRelativeUrl = targetListTemplate.ServerRelativeUrl;
                                    compareListTemplate.SiteUniqueId = targetListTemplate.SiteUniqueId;
                                    compareListTemplate.SiteId = targetListTemplate.SiteId;
                                    compareListTemplate.ListTemplateName = targetListTemplate.ListTemplateName;
                                    compareListTemplate.ListTemplateUniqueId = targetListTemplate.ListTemplateUniqueId;
                                    compareListTemplate.JobId = targetListTemplate.jobId;
                                    compareListTemplate.Flag = targetListTemplate.Flag;
                                    compareListTemplate.Difference = targetListTemplate.Difference;
                                    compareListTemplates.Add(compareListTemplate);
                                }
                            }
                        }

                        if (parentFrm._treelistView._trackChangesType.Contains(ShowTrackChangesType.Right))
                        {
                            // Target-only templates get no source entry, so their row shows a
                            // value only in the target job's column.
                            foreach (var targetListTemplate in differentTargetListTemplateslookup)
                            {
                                CompareListTemplateViewModel compareListTemplate = new CompareListTemplateViewModel();
                                compareListTemplate.Url = targetListTemplate.Url;
                                compareListTemplate.ServerRelativeUrl = targetListTemplate.ServerRelativeUrl;
                                compareListTemplate.SiteUniqueId = targetListTemplate.SiteUniqueId;
                                compareListTemplate.SiteId = targetListTemplate.SiteId;
                                compareListTemplate.ListTemplateName = targetListTemplate.ListTemplateName;
                                compareListTemplate.ListTemplateUniqueId = targetListTemplate.ListTemplateUniqueId;
                                compareListTemplate.JobId = targetListTemplate.jobId;
                                compareListTemplate.Flag = targetListTemplate.Flag;
                                compareListTemplate.Difference = targetListTemplate.Difference;
                                compareListTemplates.Add(compareListTemplate);
                            }
                        }

                        // Grouping key: the server-relative URL for DifferentAgent, otherwise the
                        // site ID. The HashSet below drops repeated keys with case-sensitive
                        // matching, while the web lookup ignores case.
                        List<string> webliststring = new List<string>();
                        #region groping
                        foreach (CompareListTemplateViewModel list in compareListTemplates)
                        {
                            if (parentFrm._agentType == AgentType.DifferentAgent)
                            {
                                webliststring.Add(list.ServerRelativeUrl);
                            }
                            else
                            {
                                webliststring.Add(list.SiteId);
                            }
                        }
                        HashSet<string> weburll = new HashSet<string>(webliststring);
                        #endregion
                        // Each distinct key becomes one top-level node. If no web matches the key,
                        // the node is still added and keeps empty cells.
                        foreach (string site in weburll)
                        {
                            // Webs are matched to the key with both sides lower-cased, by
                            // ServerRelativeUrl or by ID depending on the agent type.
                            List<Web> sources = new List<Web>();
                            if (parentFrm._agentType == AgentType.DifferentAgent)
                                sources = parentFrm.compareDataModelWebs.Where(x => x.ServerRelativeUrl.ToLower() == site.ToLower()).AsEnumerable().ToList();
                            else
                                sources = parentFrm.compareDataModelWebs.Where(x => x.ID.ToString().ToLower() == site.ToLower()).AsEnumerable().ToList();
                            TreeGridNode siteNode = null;
                            // Off the grid's thread the Add is marshalled to the dispatcher and
                            // awaited, so siteNode is set before the loops below use it.
                            if (parentFrm._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(delegate
                                {
                                    siteNode = parentFrm._treeGridView.Nodes.Add("");
                                }));
                            }
                            else
                            {
                                siteNode = parentFrm._treeGridView.Nodes.Add("");
                            }
                            // Each matching web writes its URL into the column of its own job, so
                            // one site node can show the site from several jobs side by side.
                            // Example: with nodeInfoList [A, B] and webs for jobs A and B, cells 0
                            // and 1 are both filled.
                            foreach (Web web in sources)
                            {
                                // columnIndex counts nodeInfoList entries, so column i always
                                // belongs to nodeInfoList[i], the same layout the template rows
                                // use.
                                int columnIndex = 0;
                                foreach (SPTreeNodeInformation spTreeNodeInfo in parentFrm.nodeInfoList)
                                {
                                    if (web.JobId == spTreeNodeInfo.JobId)
                                    {
                                        string siteName = web.Url;
                                        siteNode.Image = parentFrm._imageList.Images["site"];
                                        DataGridViewCell cell = siteNode.Cells[columnIndex];
                                        cell.Value = siteName;
                                        // Template rows are built only when the web has a
                                        // WebContentTypes value. Otherwise the site node gets its
                                        // URL but no child rows.
                                        if (web.WebContentTypes != null)
                                        {
                                            // Names are collected from every item in
                                            // compareListTemplates, not only those for the current
                                            // site key, and the HashSet keeps one row per distinct
                                            // name.
                                            var webtemplateslisttemp = new List<string>();
                                            foreach (CompareListTemplateViewModel list in compareListTemplates)
                                            {
                                                webtemplateslisttemp.Add(list.ListTemplateName);
                                            }
                                            HashSet<string> webtemplates = new HashSet<string>((webtemplateslisttemp));
                                            foreach (string listTemplate in webtemplates)
                                            {
                                                TreeGridNode listTemplaterow = null;
                                                List<ComparisonDetails> newNodeInformation = new List<ComparisonDetails>();
                                                // Rows are built only during the first web's pass,
                                                // so the other webs of the same site do not add the
                                                // row again. The inner loop fills every job's column
                                                // anyway.
                                                if (web == sources[0])
                                                {
                                                    int columnWebIndex = 0;
                                                    List<CompareListTemplateViewModel> detailedlist = compareListTemplates.Where(m => m.ListTemplateName == listTemplate).ToList();
                                                    if (detailedlist.Count > 0)
                                                    {
                                                        if (parentFrm._treeGridView.InvokeRequired)
                                                        {
                                                            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(delegate
                                                            {
                                                                listTemplaterow = siteNode.Nodes.Add("");
                                                            }));
                                                        }
                                                        else
                                                        {
                                                            listTemplaterow = siteNode.Nodes.Add("");
                                                        }
                                                        // Columns follow nodeInfoList order, as in the site
                                                        // row. Each item whose JobId matches the column's
                                                        // job writes its name there, and when several match,
                                                        // the last name written stays.
                                                        foreach (SPTreeNodeInformation newTreeNodeInfo in parentFrm.nodeInfoList)
                                                        {
                                                            foreach (CompareListTemplateViewModel detaillist in detailedlist)
                                                            {
                                                                if (detaillist.JobId == newTreeNodeInfo.JobId)
                                                                {
                                                                    ComparisonDetails newfields = new ComparisonDetails();
                                                                    newfields.Type = (SPTreeNodeType.PresentationWebTemplateContentTypes);
                                                                    newfields.UniqueId = detaillist.ListTemplateUniqueId;
                                                                    newfields.JobId = detaillist.JobId;
                                                                    // Difference holds comma-separated names; for
                                                                    // example "Title,Description" becomes two entries. A
                                                                    // null Difference leaves differences unset.
                                                                    if (detaillist.Difference != null)
                                                                    {
                                                                        newfields.differences = detaillist.Difference.Split(',').ToList();
                                                                    }
                                                                    newNodeInformation.Add(newfields);
                                                                    string value = detaillist.ListTemplateName;
                                                                    DataGridViewCell templateCell = listTemplaterow.Cells[columnWebIndex];
                                                                    listTemplaterow.Image = parentFrm._imageList.Images["Webtemplates"]; ;
                                                                    templateCell.Value = value;
                                                                    // ForeColor is set on the whole row, so one
                                                                    // Different item in any column turns every column of
                                                                    // that row red.
                                                                    if (detaillist.Flag == "Different")
                                                                    {
                                                                        listTemplaterow.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                                    }
                                                                }
                                                            }
                                                            // The template icon is shown only when the cell
                                                            // holds a value other than null or "", so columns of
                                                            // jobs without this template stay plain.
                                                            TreeGridCell firstCell = listTemplaterow.Cells[columnWebIndex] as TreeGridCell;
                                                            if (firstCell.Value != null && firstCell.Value != "")
                                                            {
                                                                firstCell.ImageVisible = true;
                                                            }
                                                            else
                                                            {
                                                                firstCell.ImageVisible = false;
                                                            }
                                                            columnWebIndex = columnWebIndex + 1;
                                                        }
                                                        // Sorting by JobId makes the Tag's order follow job
                                                        // IDs rather than the order in which columns were
                                                        // filled.
                                                        newNodeInformation = newNodeInformation.OrderBy(m => m.JobId).ToList();
                                                        listTemplaterow.Tag = newNodeInformation;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    // This runs for every column, matching or not. A column of
                                    // another job keeps its icon hidden unless an earlier web in
                                    // this site already filled it.
                                    TreeGridCell cellt = siteNode.Cells[columnIndex] as TreeGridCell;
                                    if (cellt.Value != null && cellt.Value != "")
                                    {
                                        cellt.ImageVisible = true;
                                    }
                                    else
                                    {
                                        cellt.ImageVisible = false;
                                    }
                                    // The column advances even when the job does not match, which
                                    // keeps each job in its fixed column.
                                    columnIndex = columnIndex + 1;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The error is only written to the log with the form and method names; nothing
                    // is rethrown or shown to the user.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeTrackerForm", "ListTempalateCompareInDatabase()", ex);
                }
            }
        }
    }
}
