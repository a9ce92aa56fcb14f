/*
 * Builds a site-group comparison from the database and writes it to two workbook tabs. Source site
 * groups, the target groups matched to each, and target groups with no source are flattened into
 * one list of CompareGroupViewModel rows. That list is walked twice, grouped by server-relative
 * URL and then by group name. The first pass writes summary rows to "Site Groups" and the second
 * writes full Group records to "Site Groups Details". Both passes share the view list and the open
 * context, and each uses a flag so that only its first group goes through the Different writer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using static Pelvera.SPInsight.Core.Exporting.XlsxExporter;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using System.Threading;
using System.Data.Entity;
using System.Threading.Tasks;
using System.Text.RegularExpressions;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Writes two tabs, "Site Groups" and "Site Groups Details", one after the other, then
        /// links them. The sheetId passed in belongs to the first tab, and the returned value is
        /// the second tab's id.
        /// </summary>
        public async Task<int> CompareHyperlinks(int sheetId, CancellationToken cts)
        {
            // The context stays open for the whole method because the details pass queries Groups
            // again for each group name after the summary tab is written.
            using (SharePointContext context = new SharePointContext(connectionString))
            {

                List<CompareSourceGroup> sourceGroups = new List<CompareSourceGroup>();
                // Entities are loaded without change tracking; the method only reads them and
                // saves nothing back.
                sourceGroups = await context.SourceSiteGroups.AsNoTracking().ToListAsync();

                List<CompareGroupViewModel> views = new List<CompareGroupViewModel>();
                foreach (var sg in sourceGroups)
                {
                    CompareGroupViewModel view = new CompareGroupViewModel();

                    view.SiteId = sg.SiteId;
                    view.ServerRelativeUrl = sg.ServerRelativeUrl;
                    view.SiteGroupId = sg.SiteGroupId;
                    view.SiteGroupUniqueId = sg.SiteGroupUniqueId;
                    view.SiteGroupName = sg.SiteGroupName;
                    view.Url = sg.Url;
                    view.JobId = sg.jobId;
                    // Each source row is added just before its own targets, so per-name lookups
                    // below see a matched pair as source first and target second; Flag and
                    // Difference are copied only for target rows.
                    view.IsSource = true;

                    views.Add(view);

                    // A null TargetedSiteGroups collection leaves the source group with no target
                    // rows, so it appears alone.
                    if (sg.TargetedSiteGroups != null)
                    {
                        foreach (var tsg in sg.TargetedSiteGroups.ToList())
                        {
                            CompareGroupViewModel tview = new CompareGroupViewModel();

                            tview.SiteId = tsg.SiteId;
                            tview.ServerRelativeUrl = tsg.ServerRelativeUrl;
                            tview.SiteGroupId = tsg.SiteGroupId;
                            tview.SiteGroupUniqueId = tsg.SiteGroupUniqueId;
                            tview.SiteGroupName = tsg.SiteGroupName;
                            tview.Url = tsg.Url;
                            tview.Flag = tsg.Flag;
                            tview.Difference = tsg.Difference;
                            tview.IsSource = false;

                            views.Add(tview);
                        }
                    }
                }

                List<CompareTargetGroup> targetGroups = new List<CompareTargetGroup>();
                // Only targets whose SourceSiteGroup is null are loaded here, and they are
                // appended as target-only rows after all source-led rows.
                targetGroups = await context.TargetSiteGroups.AsNoTracking().Where(m => m.SourceSiteGroup == null).ToListAsync();

                foreach (var tg in targetGroups)
                {
                    CompareGroupViewModel tview = new CompareGroupViewModel();

                    tview.SiteId = tg.SiteId;
                    tview.ServerRelativeUrl = tg.ServerRelativeUrl;
                    tview.SiteGroupId = tg.SiteGroupId;
                    tview.SiteGroupUniqueId = tg.SiteGroupUniqueId;
                    tview.SiteGroupName = tg.SiteGroupName;
                    tview.Url = tg.Url;
                    tview.Flag = tg.Flag;
                    tview.Difference = tg.Difference;
                    tview.IsSource = false;

                    views.Add(tview);
                }

                #region SiteGroups

                List<string> serverRelativeUrls = new List<string>();
                // These distinct URLs, in first-seen order, drive both passes, so both tabs list
                // sites and groups in the same order.
                serverRelativeUrls = views.Select(m => m.ServerRelativeUrl).Distinct().ToList();
                bool groupsSheetCreated = false;
                bool detailsSheetCreated = false;
                foreach (var serverRelativeUrl in serverRelativeUrls)
                {
                    if (serverRelativeUrl != null)
                    {
                        List<string> siteGroupNames = new List<string>();
                        // Names are gathered per URL, so a group name used on two sites is written
                        // once for each site.
                        siteGroupNames = views.Where(m => m.ServerRelativeUrl == serverRelativeUrl).Select(m => m.SiteGroupName).Distinct().ToList();
                        foreach (var siteGroupName in siteGroupNames)
                        {
                            // Null or empty group names are skipped, so such rows reach neither
                            // tab.
                            if (siteGroupName != null && siteGroupName != "")
                            {
                                List<string> types = new List<string>();

                                // isSources holds the distinct IsSource values for this URL and
                                // name: [true, false] for a matched pair, [true] for a source
                                // alone, [false] for targets only.
                                List<bool> isSources = views.Where(m => m.SiteGroupName == siteGroupName && m.ServerRelativeUrl == serverRelativeUrl).Select(m => m.IsSource).Distinct().ToList();
                                // flags keeps every row's Flag in list order with no Distinct, so
                                // for a matched pair flags[0] belongs to the source and flags[1]
                                // to the first target.
                                List<string> flags = views.ToList().Where(m => m.SiteGroupName == siteGroupName && m.ServerRelativeUrl == serverRelativeUrl).AsEnumerable().Select(m => m.Flag).ToList();

                                // Rows keep the same source-then-target order as flags.
                                List<TableFormat> rows = views.ToList().Where(m => m.ServerRelativeUrl == serverRelativeUrl && m.SiteGroupName == siteGroupName).AsEnumerable().Select(m => new TableFormat(m.Url, m.Name, m.SiteCollectionUrl, m.SiteGroupName, m.Owner, m.Members)).ToList();
                                if (rows.Count > 0)
                                {
                                    List<TableFormat> finalResult = new List<TableFormat>();
                                    TableFormat emptyRecord = new TableFormat();
                                    // isSources[0] always exists here because rows is non-empty. A
                                    // target-only group gets an empty TableFormat ahead of its
                                    // first row, and any further rows are dropped, so the target
                                    // sits in second position like a matched pair's target. For
                                    // [true], !isSources[0] is false, so no padding happens.
                                    if (isSources.Count <= 1 && !isSources[0])
                                    {
                                        finalResult.Add(emptyRecord);
                                        finalResult.Add(rows[0]);
                                        rows = finalResult;
                                    }

                                    // Example: a source row plus a target whose Flag is
                                    // "Title,Owner" gives two flags, and the split gives 2 parts,
                                    // so types gets "Different". A null target flag gives "Same".
                                    // A lone row, including a single target-only row, gives
                                    // "Details".
                                    if (flags.Count > 1)
                                    {
                                        if (flags[1] != null)
                                        {
                                            int difference = flags[1].Split(',').ToArray().Count();
                                            if (difference > 0)
                                            {
                                                types.Add("Different");
                                            }
                                            else
                                            {
                                                types.Add("Same");
                                            }
                                        }
                                        else
                                        {
                                            types.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        types.Add("Details");
                                    }

                                    // Only the first group written takes the Different
                                    // path, which passes SheetType.Groups. Every later group goes
                                    // through UpdateCompareSameSheet and is added to the same
                                    // sheetId.
                                    if (!groupsSheetCreated)
                                    {
                                        // UpdateTotalCount is passed as the progress callback only
                                        // when indicator is set; otherwise a null callback is
                                        // passed.
                                        UpdateCompareDifferentSheet("Site Groups", sheetId, rows, SheetType.Groups, indicator == null ? (Action<string>)null : UpdateTotalCount, cts, types, true, null);
                                        groupsSheetCreated = true;
                                    }
                                    else
                                    {
                                        UpdateCompareSameSheet("Site Groups", sheetId, rows, (int)SheetType.SiteGroups, indicator == null ? (Action<string>)null : UpdateTotalCount, cts, types, true, null);
                                    }
                                }
                            }
                        }
                    }
                }
                // The id advances once after the summary pass, so the details tab uses the
                // passed-in id plus one even when no summary group was written.
                sheetId++;

                #endregion

                #region Site Group Details

                // The same URLs and names are walked again in the same order, so each detail block
                // lines up with its summary block.
                foreach (var serverRelativeUrl in serverRelativeUrls)
                {
                    if (serverRelativeUrl != null)
                    {
                        List<string> siteGroupNames = new List<string>();
                        siteGroupNames = views.Where(m => m.ServerRelativeUrl == serverRelativeUrl).Select(m => m.SiteGroupName).Distinct().ToList();
                        foreach (var siteGroupName in siteGroupNames)
                        {
                            if (siteGroupName != null && siteGroupName != "")
                            {
                                List<bool> isSources = views.Where(m => m.SiteGroupName == siteGroupName && m.ServerRelativeUrl == serverRelativeUrl).Select(m => m.IsSource).Distinct().ToList();
                                // contentTypeUniqueId holds the distinct SiteGroupUniqueId values
                                // of the rows for this URL and name.
                                List<int> contentTypeUniqueId = views.Where(m => m.ServerRelativeUrl == serverRelativeUrl && m.SiteGroupName == siteGroupName).AsEnumerable().Select(m => m.SiteGroupUniqueId).Distinct().ToList();
                                // One query per group name loads every Group whose uniqueId is in
                                // that list, so detail rows come from the Groups table rather than
                                // from the view rows.
                                List<Group> groups = await context.Groups.AsNoTracking().Where(m => contentTypeUniqueId.Contains(m.uniqueId)).ToListAsync();

                                if (groups.Count > 0)
                                {
                                    List<Group> finalResult = new List<Group>();
                                    Group emptyRecord = new Group();
                                    // This is the same target-only padding as in the summary pass:
                                    // an empty Group goes first and only groups[0] is kept. A name
                                    // whose ids match no Group is skipped here even though it may
                                    // have a summary row.
                                    if (isSources.Count <= 1 && !isSources[0])
                                    {
                                        finalResult.Add(emptyRecord);
                                        finalResult.Add(groups[0]);
                                        groups = finalResult;
                                    }

                                    // Here too, the first group written takes the Different path
                                    // and every later pair goes through the Same path on the same
                                    // sheetId.
                                    if (!detailsSheetCreated)
                                    {
                                        // Each Group, including the empty padding record, is
                                        // wrapped in a GroupViewModel before writing; no types
                                        // list is passed for detail rows.
                                        UpdateCompareDifferentSheet("Site Groups Details", sheetId, groups.Select(m => new GroupViewModel(m)), SheetType.Groups, indicator == null ? (Action<string>)null : UpdateTotalCount, cts, null, false, null);
                                        detailsSheetCreated = true;
                                    }
                                    else
                                    {
                                        UpdateCompareSameSheet("Site Groups Details", sheetId, groups.Select(m => new GroupViewModel(m)), (int)SheetType.SiteGroupDetails, indicator == null ? (Action<string>)null : UpdateTotalCount, cts, null, false, null);
                                    }
                                }
                            }
                        }
                    }
                }

                #endregion

                // The two-string overload is called only after both tabs are written, and the
                // names it gets match the tab names used above.
                CompareHyperlinks("Site Groups", "Site Groups Details");
                return sheetId;
            }
        }
    }
}
