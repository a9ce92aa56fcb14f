/*
 * Builds two comparison worksheets, "Site Permissions" and "Site Permissions Details", from the
 * stored source and target site permission records. Each source record is flattened into a list,
 * followed by its targeted records, and then target records with no source are appended. The list
 * is grouped by ServerRelativeUrl and SitePermissionName. Each group is written as summary rows
 * with a Different, Same or Details label, and then as detail rows looked up from SitePermissions
 * by unique id. The two sheets use consecutive sheet ids and are linked by CompareHyperlinks.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        // SitePermissions Sheets
        private async Task<int> CompareSitePermissionsAsync2(int sheetId)
        {
            // Every query, including the per-group lookup in the details pass, runs on this one
            // context, which is disposed before the method returns.
            using (var context = new SharePointContext(connectionString))
            {
                List<CompareSourceSitePermission> CompareSourceDetails = new List<CompareSourceSitePermission>();
                // Loads the whole source table into memory without change tracking, so the rows
                // are read-only snapshots.
                CompareSourceDetails = await context.SourceSitePermissions.AsNoTracking().ToListAsync();
                List<CompareSitePermissionViewModel> CompareDetails = new List<CompareSitePermissionViewModel>();
                // Flattening keeps each source row directly ahead of its own targeted rows, and
                // later index-based checks rely on that order.
                foreach (CompareSourceSitePermission row in CompareSourceDetails)
                {
                    CompareSitePermissionViewModel data = new CompareSitePermissionViewModel();
                    data.SiteId = row.SiteId;
                    data.ServerRelativeUrl = row.ServerRelativeUrl;
                    data.SitePermissionId = row.SitePermissionId;
                    data.SitePermissionUniqueId = row.SitePermissionUniqueId;
                    data.SitePermissionName = row.SitePermissionName;
                    data.Url = row.Url;
                    data.JobId = row.jobId;
                    // Only rows built from source records are marked IsSource true; Flag and
                    // Difference are left unset for them.
                    data.IsSource = true;
                    CompareDetails.Add(data);
                    // A source with a null TargetedSitePermissions collection is still listed,
                    // just with no counterpart rows.
                    if (row.TargetedSitePermissions != null)
                    {
                        foreach (var details in row.TargetedSitePermissions.ToList())
                        {
                            CompareSitePermissionViewModel row1 = new CompareSitePermissionViewModel();
                            row1.SiteId = details.SiteId;
                            row1.ServerRelativeUrl = details.ServerRelativeUrl;
                            row1.SitePermissionId = details.SitePermissionId;
                            row1.SitePermissionUniqueId = details.SitePermissionUniqueId;
                            row1.SitePermissionName = details.SitePermissionName;
                            row1.Url = details.Url;
                            row1.Flag = details.Flag;
                            row1.Difference = details.Difference;
                            row1.IsSource = false;
                            CompareDetails.Add(row1);
                        }
                    }
                }
                // Targets already reached through a source are excluded by the null-source filter,
                // so they are not added a second time.
                List<CompareTargetSitePermission> CompareTargetDetails = await context.TargetSitePermissions.AsNoTracking().
                    Where(m => m.SourceSitePermission == null).ToListAsync();
                foreach (var details in CompareTargetDetails)
                {
                    CompareSitePermissionViewModel row1 = new CompareSitePermissionViewModel();
                    row1.SiteId = details.SiteId;
                    row1.ServerRelativeUrl = details.ServerRelativeUrl;
                    row1.SitePermissionId = details.SitePermissionId;
                    row1.SitePermissionUniqueId = details.SitePermissionUniqueId;
                    row1.SitePermissionName = details.SitePermissionName;
                    row1.Url = details.Url;
                    row1.Flag = details.Flag;
                    row1.Difference = details.Difference;
                    row1.IsSource = false;
                    CompareDetails.Add(row1);
                }
                List<string> serverRelativeUrls = new List<string>();
                // Distinct keeps first-seen order, and that order decides which group is written
                // first; a null URL survives here but is skipped in both passes.
                serverRelativeUrls = CompareDetails.Select(m => m.ServerRelativeUrl).Distinct().ToList();
                List<string> sitePermissionNames = new List<string>();
                // Tracks whether the summary sheet has been started, so that the first qualifying
                // group creates it.
                bool summaryCreated = false;
                foreach (var serverRelativeUrl in serverRelativeUrls)
                {
                    if (serverRelativeUrl != null)
                    {
                        // Names are compared with ordinary string equality, so "Owners" and
                        // "owners" become separate groups.
                        sitePermissionNames = CompareDetails.Where(m => m.ServerRelativeUrl == serverRelativeUrl).Select(m => m.SitePermissionName).Distinct().ToList();
                        foreach (var sitePermissionName in sitePermissionNames)
                        {
                            if (sitePermissionName != "" && sitePermissionName != null)
                            {
                                List<string> SitePermissionCount = new List<string>();
                                // The group always has at least one record, since its name came
                                // from it, so Target has at least one element and Target[0] below
                                // cannot fail.
                                List<bool> Target = CompareDetails.Where(m => m.SitePermissionName == sitePermissionName && m.ServerRelativeUrl == serverRelativeUrl).Select(m => m.Target).ToList().Distinct().ToList();
                                List<CompareSitePermissionViewModel> matchingRecords = CompareDetails.ToList().Where(m => m.SitePermissionName == sitePermissionName && m.ServerRelativeUrl == serverRelativeUrl).ToList();
                                // Differences keep the order of the matched records, so index 1 is
                                // the second record of the group, normally the first target after
                                // its source.
                                List<string> difference = matchingRecords.Select(m => m.Difference).ToList();
                                List<CompareSitePermissionViewModel> matchingRecords1 = CompareDetails.ToList().Where(m => m.SitePermissionName == sitePermissionName && m.ServerRelativeUrl == serverRelativeUrl).ToList();
                                // Each matched view model becomes one Row, in the same order as
                                // CompareDetails.
                                List<Row> CompareData = matchingRecords1.Select(CompareSitePermissionViewModel => new Row(CompareSitePermissionViewModel)).ToList();
                                if (CompareData.Count > 0)
                                {
                                    List<Row> CompareData1 = new List<Row>();
                                    Row row = new Row();
                                    // When every record in the group has Target false, the group
                                    // is reduced to a blank Row followed by its first record. For
                                    // example, three records that are all false are written as
                                    // [blank, first].
                                    if (Target.Count <= 1 && Target[0] == false)
                                    {
                                        CompareData1.Add(row);
                                        CompareData1.Add(CompareData[0]);
                                        CompareData = CompareData1;
                                    }
                                    // A group with two or more records is labelled from the second
                                    // record's Difference. For example, "alice,bob" splits into 2
                                    // parts, so Users is 2 and the label is "Different"; a null
                                    // Difference gives "Same".
                                    if (difference.Count > 1)
                                    {
                                        if (difference[1] != null)
                                        {
                                            int Users = difference[1].Split(',').Count();
                                            if (Users > 0)
                                            {
                                                SitePermissionCount.Add("Different");
                                            }
                                            else
                                            {
                                                SitePermissionCount.Add("Same");
                                            }
                                        }
                                        else
                                        {
                                            SitePermissionCount.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        // A group with only one record gets "Details" and no Same
                                        // or Different label.
                                        SitePermissionCount.Add("Details");
                                    }
                                    // The first group written goes through
                                    // UpdateCompareDifferentSheet; every later group goes through
                                    // UpdateCompareSameSheet. Names that are null or empty are
                                    // skipped, and no call for them is made.
                                    if (!summaryCreated)
                                    {
                                        summaryCreated = true;
                                        // When no indicator is set, a null callback is passed
                                        // instead of IndicatorUpdation4, so progress reporting is
                                        // off.
                                        UpdateCompareDifferentSheet("Site Permissions", sheetId, CompareData, SheetType.SitePermission, indicator == null ? null : IndicatorUpdation4, cts, SitePermissionCount, true);
                                    }
                                    else
                                    {
                                        UpdateCompareSameSheet("Site Permissions", sheetId, CompareData, 1, indicator == null ? null : IndicatorUpdation5, cts, SitePermissionCount, true);
                                    }
                                }
                            }
                        }
                    }
                }
                // The details sheet takes the next id. For example, a summary written to sheet 5
                // puts details on sheet 6, and 6 is returned.
                sheetId = sheetId + 1;
                // Works separately from summaryCreated, so the details sheet is created by its own
                // first qualifying group.
                bool detailsCreated = false;
                foreach (var serverRelativeUrl in serverRelativeUrls)
                {
                    if (serverRelativeUrl != null)
                    {
                        sitePermissionNames = CompareDetails.Where(m => m.ServerRelativeUrl == serverRelativeUrl).Select(m => m.SitePermissionName).Distinct().ToList();
                        foreach (var sitePermissionName in sitePermissionNames)
                        {
                            if (sitePermissionName != null && sitePermissionName != "")
                            {
                                // Not empty for the same reason as Target above, so
                                // SourceOrTarget1[0] at the check below is always present.
                                List<bool> SourceOrTarget1 = CompareDetails.Where(m => m.SitePermissionName == sitePermissionName && m.ServerRelativeUrl == serverRelativeUrl).Select(m => m.Target).Distinct().ToList();
                                List<int> SitePermissionsUniqueId = CompareDetails.Where(m => m.SitePermissionName == sitePermissionName && m.ServerRelativeUrl == serverRelativeUrl).Select(m => m.SitePermissionUniqueId).Distinct().ToList();
                                // Each URL and name group triggers its own database query, with
                                // Contains filtering SitePermissions to the unique ids found in
                                // that group.
                                List<SitePermission> UserInfoList = await context.SitePermissions.AsNoTracking().Where(m => SitePermissionsUniqueId.Contains(m.uniqueId)).ToListAsync();
                                // A group with no matching SitePermissions rows writes nothing
                                // here, so the details sheet can hold fewer groups than the
                                // summary sheet.
                                if (UserInfoList.Count > 0)
                                {
                                    List<SitePermission> SitePermissions = new List<SitePermission>();
                                    SitePermission row = new SitePermission();
                                    // Mirrors the summary pass: when every Target value is false,
                                    // the results become an empty SitePermission followed by the
                                    // first result only.
                                    if (SourceOrTarget1.Count <= 1 && SourceOrTarget1[0] == false)
                                    {
                                        SitePermissions.Add(row);
                                        SitePermissions.Add(UserInfoList[0]);
                                        UserInfoList = SitePermissions;
                                    }
                                    if (!detailsCreated)
                                    {
                                        detailsCreated = true;
                                        // The details sheet gets no label list and a false flag,
                                        // unlike the summary. Later groups append through
                                        // UpdateCompareSameSheet with 3 where the summary used 1.
                                        UpdateCompareDifferentSheet("Site Permissions Details", sheetId, UserInfoList.Select(m => new SitePermissionViewModel(m)), SheetType.SitePermission, indicator == null ? null : IndicatorUpdation6, cts, null, false);
                                    }
                                    else
                                    {
                                        UpdateCompareSameSheet("Site Permissions Details", sheetId, UserInfoList.Select(m => new SitePermissionViewModel(m)), 3, indicator == null ? null : IndicatorUpdation7, cts, null, false);
                                    }
                                }
                            }
                        }
                    }
                }
                // Runs only after both sheets are filled, and links them by the same names they
                // were written under.
                CompareHyperlinks("Site Permissions", "Site Permissions Details");
            }
            // Returns the details sheet id, which is always exactly one more than the id passed
            // in.
            return sheetId;
        }
    }
}
