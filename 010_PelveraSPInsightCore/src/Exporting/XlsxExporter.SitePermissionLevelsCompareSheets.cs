/*
 * Builds a two-sheet Excel comparison of SharePoint site permission levels from the stored
 * comparison data. The source levels, their paired target levels and the target levels with no
 * source are flattened into one list of view models. That list is grouped by server-relative URL
 * and then by permission level name. Each group first writes one row pair to the "Site Permission
 * Levels" summary sheet, then writes its stored role definitions to the "Site Permission Level
 * Details" sheet on the next sheet id. The two sheets are hyperlinked at the end. The first write
 * to each sheet creates its layout, and every later write appends to that sheet, so two flags
 * track which sheets already exist.
 */
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Writes the summary sheet at sheetId and the details sheet at sheetId + 1, and returns
        /// the details sheet's id. The token source is passed on to every sheet writer.
        /// </summary>
        public async Task<int> ExportPermissionLevels(int sheetId, CancellationTokenSource cts)
        {
            // One context serves every query here, including the per-name detail queries in the
            // second loop. It is disposed only after the hyperlinks are written.
            using (SharePointContext sharePointContext = new SharePointContext(this.connectionString))
            {
                List<CompareSourcePermissionLevel> sourcePermissionLevels = new List<CompareSourcePermissionLevel>();
                // Rows are only read and converted, so they are loaded without change tracking.
                sourcePermissionLevels = await sharePointContext.SourceSitePermissionLevels.AsNoTracking().ToListAsync();
                List<ComparePermissionLevelViewModel> permissionLevels = new List<ComparePermissionLevelViewModel>();
                foreach (var sourcePermissionLevel in sourcePermissionLevels)
                {
                    // Each source row is followed at once by its targeted rows, so within a URL
                    // and name the source comes first. Only source rows carry JobId, and only
                    // target rows carry Flag and Difference, so a source row keeps the default
                    // values for those two.
                    permissionLevels.Add(new ComparePermissionLevelViewModel
                    {
                        SiteId = sourcePermissionLevel.SiteId,
                        ServerRelativeUrl = sourcePermissionLevel.ServerRelativeUrl,
                        PermissionLevelId = sourcePermissionLevel.PermissionLevelId,
                        PermissionLevelUniqueId = sourcePermissionLevel.PermissionLevelUniqueId,
                        PermissionLevelName = sourcePermissionLevel.PermissionLevelName,
                        Url = sourcePermissionLevel.Url,
                        JobId = sourcePermissionLevel.jobId,
                        IsSource = true
                    });
                    // A source with no targeted collection adds just its own row.
                    if (sourcePermissionLevel.TargetedPermissionLevels != null)
                        foreach (var targetPermissionLevel in sourcePermissionLevel.TargetedPermissionLevels.ToList())
                        {
                            permissionLevels.Add(new ComparePermissionLevelViewModel
                            {
                                SiteId = targetPermissionLevel.SiteId,
                                ServerRelativeUrl = targetPermissionLevel.ServerRelativeUrl,
                                PermissionLevelId = targetPermissionLevel.PermissionLevelId,
                                PermissionLevelUniqueId = targetPermissionLevel.PermissionLevelUniqueId,
                                PermissionLevelName = targetPermissionLevel.PermissionLevelName,
                                Url = targetPermissionLevel.Url,
                                Flag = targetPermissionLevel.Flag,
                                Difference = targetPermissionLevel.Difference,
                                IsSource = false
                            });
                        }
                }

                List<CompareTargetPermissionLevel> targetPermissionLevels = new List<CompareTargetPermissionLevel>();
                // Only targets with no paired source are loaded here. Paired targets were already
                // added through their source, so they are not added twice.
                targetPermissionLevels = await sharePointContext.TargetSitePermissionLevels.AsNoTracking().Where(m => m.SourcePermissionLevel == null).ToListAsync();
                foreach (var targetPermissionLevel in targetPermissionLevels)
                {
                    permissionLevels.Add(new ComparePermissionLevelViewModel
                    {
                        SiteId = targetPermissionLevel.SiteId,
                        ServerRelativeUrl = targetPermissionLevel.ServerRelativeUrl,
                        PermissionLevelId = targetPermissionLevel.PermissionLevelId,
                        PermissionLevelUniqueId = targetPermissionLevel.PermissionLevelUniqueId,
                        PermissionLevelName = targetPermissionLevel.PermissionLevelName,
                        Url = targetPermissionLevel.Url,
                        Flag = targetPermissionLevel.Flag,
                        Difference = targetPermissionLevel.Difference,
                        IsSource = false
                    });
                }

                List<string> distinctPermissionLevelNames = new List<string>();
                bool summaryLayoutCreated = false;
                bool detailLayoutCreated = false;
                // The URL list can hold null, and the loop skips it. Both loops below use this
                // same list.
                List<string> distinctReportUrls = permissionLevels.Select(s => s.ServerRelativeUrl).Distinct().ToList();
                foreach (string reportUrl in distinctReportUrls)
                {
                    if (reportUrl != null)
                    {
                        // Names are gathered per URL, so the same name under two URLs forms two
                        // separate groups.
                        distinctPermissionLevelNames = permissionLevels.Where(w => w.ServerRelativeUrl == reportUrl).Select(m => m.PermissionLevelName).Distinct().ToList();
                        foreach (string permissionLevelName in distinctPermissionLevelNames)
                        {
                            // Rows with a null or empty name are never exported.
                            if (permissionLevelName != null && permissionLevelName != "")
                            {
                                List<string> informationMessages = new List<string>();

                                // The distinct IsSource values show which sides have this level:
                                // [true, false] for both sides, [true] for source only, and
                                // [false] for target only.
                                List<bool> isSourceValues = permissionLevels.Where(w => w.ServerRelativeUrl == reportUrl && w.PermissionLevelName == permissionLevelName).Select(m => m.IsSource == true).Distinct().ToList();

                                // Differences follow list order, so index 0 is the source row,
                                // whose Difference is unset, and index 1 is the first target row.
                                // Example: a source "Contribute" with one target whose Difference
                                // is "Name,Order" gives [null, "Name,Order"].
                                List<string> differences = permissionLevels.ToList().Where(w => w.ServerRelativeUrl == reportUrl && w.PermissionLevelName == permissionLevelName).AsEnumerable().Select(m => m.Difference).ToList();

                                List<ComparePermissionLevelViewModel> matchingPermissionLevels = permissionLevels.ToList().Where(w => w.ServerRelativeUrl == reportUrl && w.PermissionLevelName == permissionLevelName).AsEnumerable().ToList();

                                List<PermissionLevelCompareViewModel> permissions = matchingPermissionLevels.Select(m => new PermissionLevelCompareViewModel
                                {
                                    PermissionLevelName = m.PermissionLevelName,
                                    ServerRelativeUrl = m.ServerRelativeUrl,
                                    Difference = m.Difference,
                                    Flag = m.Flag,
                                    IsSource = m.IsSource
                                }).ToList();

                                // The name was taken from this URL's rows, so at least one row
                                // matches, and the isSourceValues[0] check below reads a value
                                // that is there.
                                if (permissions.Count > 0)
                                {
                                    List<PermissionLevelCompareViewModel> sourcePermissions = new List<PermissionLevelCompareViewModel>();
                                    PermissionLevelCompareViewModel emptyProperty = new PermissionLevelCompareViewModel();

                                    // A level found only on the target side gets a blank row in
                                    // the source position. Example: [false] turns the list into
                                    // [empty, first target row], and any further target rows for
                                    // that name are dropped.
                                    if (isSourceValues.Count <= 1 && isSourceValues[0] == false)
                                    {
                                        sourcePermissions.Add(emptyProperty);
                                        sourcePermissions.Add(permissions[0]);

                                        permissions = sourcePermissions;
                                    }
                                    // With only one row there is nothing to compare, so the
                                    // message is "Details". With two or more rows, the second
                                    // row's Difference decides it, and a null Difference means
                                    // "Same".
                                    if (differences.Count > 1)
                                    {
                                        if (differences[1] != null)
                                        {
                                            int differenceCount = differences[1].Split(new char[] { ',' }).ToArray().Count();
                                            if (differenceCount > 0)
                                            {
                                                informationMessages.Add("Different");
                                            }
                                            else
                                            {
                                                informationMessages.Add("Same");
                                            }
                                        }
                                        else
                                        {
                                            informationMessages.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        informationMessages.Add("Details");
                                    }
                                    // The first level written creates the sheet layout; every
                                    // later level is appended to that same sheet.
                                    if (!summaryLayoutCreated)
                                    {
                                        summaryLayoutCreated = true;
                                        // The callback is set only when an indicator exists. The
                                        // first write uses the "different source" callback and the
                                        // later appends use the plain one.
                                        this.UpdateCompareDifferentSheet<PermissionLevelCompareViewModel>("Site Permission Levels", sheetId, permissions, SheetType.LayoutSheet, this.indicator != null ? this.UpdateDifferentSourceIndicatorProperty : (Action<string>)null, cts, informationMessages, true);
                                    }
                                    else
                                    {
                                        this.UpdateCompareSameSheet<PermissionLevelCompareViewModel>("Site Permission Levels", sheetId, permissions, 1, this.indicator != null ? this.UpdateSourceIndicatorProperty : (Action<string>)null, cts, informationMessages, true);
                                    }
                                }
                            }
                        }
                    }
                }
                // Details go on the sheet after the summary. This id is also the value the method
                // returns.
                sheetId++;
                // This loop repeats the first loop's URL and name selection over the same list, so
                // it visits the groups in the same order as the summary rows.
                foreach (string reportUrl in distinctReportUrls)
                {
                    if (reportUrl != null)
                    {
                        distinctPermissionLevelNames = permissionLevels.Where(w => w.ServerRelativeUrl == reportUrl).Select(m => m.PermissionLevelName).Distinct().ToList();
                        foreach (string siteTemplateName in distinctPermissionLevelNames)
                        {
                            // Null and empty names are skipped here too, so the number of detail
                            // blocks matches the number of summary rows.
                            if (siteTemplateName != "" && siteTemplateName != null)
                            {
                                List<bool> isSourceValues = permissionLevels.Where(w => w.ServerRelativeUrl == reportUrl && w.PermissionLevelName == siteTemplateName).Select(m => m.IsSource == true).Distinct().ToList();

                                // The unique ids are taken from both sides, so the query can
                                // return definitions from the source and the target for one name.
                                List<int> sitePermissionLevelsUniqueId = permissionLevels.Where(w => w.ServerRelativeUrl == reportUrl && w.PermissionLevelName == siteTemplateName).Select(m => m.PermissionLevelUniqueId).Distinct().ToList();

                                // Fetches the stored role definitions for every unique id under
                                // this URL and name, one query per level. A level whose ids have no
                                // stored definition gets a blank detail block, so the blocks stay
                                // in step with the summary rows that CompareHyperlinks links by
                                // position.
                                var WebPermissions = await sharePointContext.WebPermissionLevels.AsNoTracking().Where(m => sitePermissionLevelsUniqueId.Contains(m.uniqueId)).ToListAsync();
                                if (WebPermissions.Count == 0)
                                    WebPermissions.Add(new WebPermissionLevel());
                                if (WebPermissions.Count > 0)
                                {
                                    List<WebPermissionLevel> informationPermission = new List<WebPermissionLevel>();
                                    WebPermissionLevel emptyProperty = new WebPermissionLevel();

                                    // This is the same source-side padding as the summary uses. A
                                    // level found only on the target side shows a blank
                                    // definition, followed by the first definition the query
                                    // returned.
                                    if (isSourceValues.Count <= 1 && isSourceValues[0] == false)
                                    {
                                        informationPermission.Add(emptyProperty);
                                        informationPermission.Add(WebPermissions[0]);

                                        WebPermissions = informationPermission;
                                    }
                                    if (!detailLayoutCreated)
                                    {
                                        detailLayoutCreated = true;
                                        // Each stored definition is mapped field by field to the
                                        // sheet's view model. The details sheet gets no
                                        // information messages, and it uses the header variants of
                                        // the indicator callbacks.
                                        this.UpdateCompareDifferentSheet<PermissionLevelViewModel>("Site Permission Level Details", sheetId, WebPermissions.Select(m => new PermissionLevelViewModel() { Permissions = m.basePermissions, Description = m.description, ID = m.id, UniqueId = m.uniqueId, Name = m.name, RoleType = m.roleType, Order = m.order, Hidden = m.hidden }), SheetType.LayoutSheet, this.indicator != null ? this.UpdateDifferentHeaderSourceIndicatorProperty : (Action<string>)null, cts, null, false);
                                    }
                                    else
                                    {
                                        // Later blocks are appended to the details sheet created
                                        // above, using the header "same source" callback.
                                        this.UpdateCompareSameSheet<PermissionLevelViewModel>("Site Permission Level Details", sheetId, WebPermissions.Select(m => new PermissionLevelViewModel() { Permissions = m.basePermissions, Description = m.description, ID = m.id, UniqueId = m.uniqueId, Name = m.name, RoleType = m.roleType, Order = m.order, Hidden = m.hidden }), 3, this.indicator != null ? this.UpdateHeaderSourceIndicatorProperty : (Action<string>)null, cts, null, false);
                                    }
                                }
                            }
                        }
                    }
                }

                // This runs only after both loops, because the links join summary rows to detail
                // blocks on two sheets that must both exist by now.
                this.CompareHyperlinks("Site Permission Levels", "Site Permission Level Details");
            }

            // This is the details sheet id, one more than the sheetId passed in, even when no rows
            // were written.
            return sheetId;
        }
    }
}
