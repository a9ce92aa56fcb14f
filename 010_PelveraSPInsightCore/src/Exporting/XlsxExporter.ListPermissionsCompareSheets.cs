/*
 * Builds two comparison sheets for list permissions from the compare tables in dbContext. First it
 * flattens source rows, their targeted matches, and unmatched target rows into one view-model
 * list, with IsSource marking which side each came from. It then groups that list by list URL and
 * permission name. A summary pass writes each group with a Same/Different/Details marker to "List
 * Permissions" at sheetId, and a details pass loads full ListPermission records for each group
 * into "List Permission Details" at sheetId + 1. In both passes the first group written calls
 * UpdateCompareDifferentSheet and later groups call UpdateCompareSameSheet, then CompareHyperlinks
 * links the two sheets.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Threading;
using System.Threading.Tasks;
using System.Data.Entity;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Compare.DataModels;


namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// To generate Excel report for all scan results.
    /// </summary> 
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Returns the details sheet id, which is always the incoming sheetId plus one. The
        /// cancellation source and the optional indicator are handed to every sheet writer call.
        /// </summary>
        public async Task<int> GenerateComparePermissionsReport(int sheetId, CancellationTokenSource cts)
        {
        
        
        List<CompareSourceListPermission> sp = new List<CompareSourceListPermission>();

        // Loads every source row without change tracking, so the view models built below are the
        // only copies used for grouping.
        sp = await dbContext.SourceListPermissions.AsNoTracking().ToListAsync();

        List<CompareListPermissionViewModel> vm = new List<CompareListPermissionViewModel>();
        foreach (var item in sp)
        {
            // Flag and Difference are not copied for source rows, so they keep the view model's
            // defaults; only target rows carry a Difference.
            CompareListPermissionViewModel s = new CompareListPermissionViewModel();
            s.ListId = item.ListId;
            s.ListName = item.ListName;
            s.ListUrl = item.ListUrl;
            s.ListUniqueId = item.ListUniqueId;
            s.ListPermissionId = item.ListPermissionId;
            s.ListPermissionName = item.ListPermissionName;
            s.ListPermissionUniqueId = item.ListPermissionUniqueId;
            s.ParentWebUrl = item.ParentWebUrl;
            s.ImageUrl = item.ImageUrl;
            s.JobId = item.jobId;
            // IsSource is what the two passes later read to find groups that hold target rows
            // only.
            s.IsSource = true;
            vm.Add(s);
            // The null check lets a source row with no populated TargetedListPermissions still
            // appear on its own.
            if (item.TargetedListPermissions != null)
            {
                foreach (var itemt in item.TargetedListPermissions.ToList())
                {
                    CompareListPermissionViewModel t = new CompareListPermissionViewModel();
                    t.ListId = itemt.ListId;
                    t.ListName = itemt.ListName;
                    t.ListUrl = itemt.ListUrl;
                    t.ListUniqueId = itemt.ListUniqueId;
                    t.ListPermissionId = itemt.ListPermissionId;
                    t.ListPermissionName = itemt.ListPermissionName;
                    t.ListPermissionUniqueId = itemt.ListPermissionUniqueId;
                    t.JobId = itemt.jobId;
                    t.Flag = itemt.Flag;
                    t.Difference = itemt.Difference;
                    t.ParentWebUrl = itemt.ParentWebUrl;
                    t.ImageUrl = itemt.ImageUrl;
                    t.IsSource = false;
                    vm.Add(t);
                }
            }
        }
        List<CompareTargetListPermission> nosp = new List<CompareTargetListPermission>();
        // Adds target rows whose SourceListPermission is null, that is, targets with no source
        // counterpart. This lets a permission that exists only on the target side still get a
        // group.
        nosp = await dbContext.TargetListPermissions.AsNoTracking().Where(m => m.SourceListPermission == null).ToListAsync();
        foreach (var itemt in nosp.ToList())
        {
            CompareListPermissionViewModel t = new CompareListPermissionViewModel();
            t.ListId = itemt.ListId;
            t.ListName = itemt.ListName;
            t.ListUrl = itemt.ListUrl;
            t.ListUniqueId = itemt.ListUniqueId;
            t.ListPermissionId = itemt.ListPermissionId;
            t.ListPermissionName = itemt.ListPermissionName;
            t.ListPermissionUniqueId = itemt.ListPermissionUniqueId;
            t.JobId = itemt.jobId;
            t.Flag = itemt.Flag;
            t.Difference = itemt.Difference;
            t.ParentWebUrl = itemt.ParentWebUrl;
            t.ImageUrl = itemt.ImageUrl;
            t.IsSource = false;
            vm.Add(t);
        }

        List<string> ds = new List<string>();
        // Distinct URLs can include null; both passes skip a null URL, so rows without a list URL
        // never reach a sheet.
        List<string> urls = vm.Select(m => m.ListUrl).Distinct().ToList();
        bool summarySheetCreated = false;
        bool detailsSheetCreated = false;

        foreach (var listurl in urls)
        {
            if (listurl != null)
            {
                // Groups within one list are keyed by permission name. Null or empty names are
                // skipped on the next check.
                ds = vm.Where(m => m.ListUrl == listurl).Select(m => m.ListPermissionName).Distinct().ToList();
                foreach (var listPermission in ds)
                {
                    if (listPermission != "" && listPermission != null)
                    {
                        var sList = new List<string>();
                        // Holds the distinct IsSource values of the group, one of {true}, {false}
                        // or both. The first value follows the order in vm.
                        List<bool> sFlags = vm.Where(m => m.ListUrl == listurl && m.ListPermissionName == listPermission).Select(m => m.IsSource).Distinct().ToList();
                        // Differences are read in vm order, where a source row comes right before
                        // its own targets. For a source with one matching target, index 0 is the
                        // source's unset Difference and index 1 is the target's.
                        var difList = vm.ToList().Where(m => m.ListUrl == listurl && m.ListPermissionName == listPermission).AsEnumerable().Select(m => m.Difference).ToList();
                        List<CompareListPermissionViewModel> vw = vm.ToList().Where(m => m.ListPermissionName == listPermission && m.ListUrl == listurl).AsEnumerable().ToList();
                        // vy is never empty here when the group exists, which keeps sFlags[0]
                        // below in range.
                        List<CompareListPermissionRow> vy = vw.Select(m => ToCompareListPermissionRow(m)).ToList();
                        if (vy.Count > 0)
                        {
                            var lst = new List<CompareListPermissionRow>();
                            CompareListPermissionRow lf = new CompareListPermissionRow();
                            // For a target-only group, sFlags is exactly {false}. An empty row is
                            // placed first so the target sits in the second position, where a
                            // source and target pair would put it. Only vy[0] is kept, so any
                            // further target rows in that group are dropped.
                            if (sFlags.Count <= 1 && !sFlags[0])
                            {
                                lst.Add(lf);
                                lst.Add(vy[0]);
                                vy = lst;
                            }
                            // Example: a source plus one target whose Difference is "Read,Write"
                            // splits into 2 pieces, so the marker is Different.
                            if (difList.Count > 1)
                            {
                                if (difList[1] != null)
                                {
                                    int count = difList[1].Split(new char[] { ',' }).ToArray().Count();
                                    if (count > 0)
                                    {
                                        sList.Add("Different");
                                    }
                                    else
                                    {
                                        sList.Add("Same");
                                    }
                                }
                                else
                                {
                                    // A null Difference on the second entry counts as Same.
                                    sList.Add("Same");
                                }
                            }
                            else
                            {
                                // A group with a single entry gets Details instead of a comparison
                                // verdict.
                                sList.Add("Details");
                            }
                            // Only the first block written goes through
                            // UpdateCompareDifferentSheet; every later block goes through
                            // UpdateCompareSameSheet on the same sheet id.
                            if (!summarySheetCreated)
                            {
                                summarySheetCreated = true;
                                // The progress callback forwards messages to indicator when one is
                                // set. Otherwise null is passed and the writer gets no callback.
                                UpdateCompareDifferentSheet("List Permissions", sheetId, vy, SheetType.CompareListPermissions, indicator == null ? (Action<string>)null : (message) => indicator.Report(message), cts, sList, true);
                            }
                            else {
                                UpdateCompareSameSheet("List Permissions", sheetId, vy, 1, indicator == null ? (Action<string>)null : (message) => indicator.Report(message), cts, sList, true);
                            }
                        }

                    }
                }
            }
        }
        // The details pass writes to the next sheet id, and that same value is returned at the
        // end.
        sheetId++;
        foreach (var ul in urls)
        {
            if (ul == null) continue;
            // Entries are filtered per URL again here, so the details groups match the summary
            // groups one for one.
            var dataset = vm.ToList().Where(m => m.ListUrl == ul);
            ds = dataset.Select(m => m.ListPermissionName).Distinct().ToList();
            foreach (var listPermission in ds)
            {
                if (listPermission != "" && listPermission != null)
                { 
                    // As in the summary pass, these flags are taken only from entries with the
                    // same list address and rights name.
                    List<bool> sFlags = vm.Where(m => m.ListUrl == ul && m.ListPermissionName == listPermission).Select(m => m.IsSource).Distinct().ToList();
                    // Unique ids are the key for loading the full permission records. Duplicates
                    // are removed before the query.
                    var listPermissions = vm.Where(m => m.ListUrl == ul && m.ListPermissionName == listPermission).Select(m => m.ListPermissionUniqueId).Distinct().ToList();
                    var listPermissionsUniqueId = listPermissions;
                    var listPermissionModels =
                        await (from m in dbContext.ListPermissions.AsNoTracking() where listPermissionsUniqueId.Contains(m.uniqueId) select m).ToListAsync();
                    // A group whose ids match no stored ListPermission record writes nothing to
                    // the details sheet.
                    if (listPermissionModels.ToList().Count != 0)
                    {
                        var lst = new List<ListPermission>();
                        ListPermission lf = new ListPermission();
                        // Uses the same target-only padding as the summary pass, with an empty
                        // ListPermission ahead of the first loaded record. The record order here
                        // comes from the query, not from vm.
                        if (sFlags.Count <= 1 && !sFlags[0])
                        {
                            lst.Add(lf);
                            lst.Add(listPermissionModels.ToList()[0]);
                            listPermissionModels = lst;
                        }
                        if (!detailsSheetCreated)
                        {
                            detailsSheetCreated = true;
                            // ViewListItems, ViewItems and EditItems fall back to "False" when
                            // null or empty, and every other field is passed through unchanged.
                            // Unlike the summary pass, this call passes null for the marker list
                            // and false for the last argument.
                            UpdateCompareDifferentSheet("List Permission Details", sheetId, listPermissionModels.Select(m => new ListPermissionViewModel()
                            {
                                ListId = m.ListId,
                                ParentWebUrl = m.ParentWebUrl,
                                ListName = m.ListName,
                                ListUrl = m.ListUrl,
                                ListUniqueId = m.ListUniqueId,
                                ListPermissionId = m.ListPermissionId,
                                ListPermissionName = m.ListPermissionName,
                                ListPermissionUrl = m.ListPermissionUrl,
                                ListPermissionUniqueId = m.uniqueId,
                                AddListItems = m.AddListItems,
                                EditListItems = m.EditListItems,
                                DeleteListItems = m.DeleteListItems,
                                ViewListItems = !string.IsNullOrEmpty(m.ViewListItems) ? m.ViewListItems : "False",
                                ApproveItems = m.ApproveItems,
                                OpenItems = m.OpenItems,
                                ViewVersions = m.ViewVersions,
                                DeleteVersions = m.DeleteVersions,
                                CreateSSInterface = m.CreateSSInterface,
                                ManagePermissions = m.ManagePermissions,
                                ViewPages = m.ViewPages,
                                AddandCustLPages = m.AddandCustLPages,
                                ManageLPermissions = m.ManageLPermissions,
                                ManageAlerts = m.ManageAlerts,
                                AddItems = m.AddItems,
                                ViewItems = !string.IsNullOrEmpty(m.ViewItems) ? m.ViewItems : "False",
                                EditItems = !string.IsNullOrEmpty(m.EditItems) ? m.EditItems : "False",
                                Open = m.Open,
                                CancelCheckout = m.CancelCheckout,
                                ImageUrl = m.ImageUrl,
                                Flag = m.Flag,
                            }), SheetType.CompareListPermissions, indicator == null ? (Action<string>)null : (message) => indicator.Report(message), cts, null, false);
                        }
                        else
                        {
                            // Later detail groups pass 3 where the summary pass passes 1. The
                            // field mapping is the same as in the first-group call above.
                            UpdateCompareSameSheet("List Permission Details", sheetId, listPermissionModels.Select(m => new ListPermissionViewModel()
                            {
                                ListId = m.ListId,
                                ParentWebUrl = m.ParentWebUrl,
                                ListName = m.ListName,
                                ListUrl = m.ListUrl,
                                ListUniqueId = m.ListUniqueId,
                                ListPermissionId = m.ListPermissionId,
                                ListPermissionName = m.ListPermissionName,
                                ListPermissionUrl = m.ListPermissionUrl,
                                ListPermissionUniqueId = m.uniqueId,
                                AddListItems = m.AddListItems,
                                EditListItems = m.EditListItems,
                                DeleteListItems = m.DeleteListItems,
                                ViewListItems = !string.IsNullOrEmpty(m.ViewListItems) ? m.ViewListItems : "False",
                                ApproveItems = m.ApproveItems,
                                OpenItems = m.OpenItems,
                                ViewVersions = m.ViewVersions,
                                DeleteVersions = m.DeleteVersions,
                                CreateSSInterface = m.CreateSSInterface,
                                ManagePermissions = m.ManagePermissions,
                                ViewPages = m.ViewPages,
                                AddandCustLPages = m.AddandCustLPages,
                                ManageLPermissions = m.ManageLPermissions,
                                ManageAlerts = m.ManageAlerts,
                                AddItems = m.AddItems,
                                ViewItems = !string.IsNullOrEmpty(m.ViewItems) ? m.ViewItems : "False",
                                EditItems = !string.IsNullOrEmpty(m.EditItems) ? m.EditItems : "False",
                                Open = m.Open,
                                CancelCheckout = m.CancelCheckout,
                                ImageUrl = m.ImageUrl,
                                Flag = m.Flag,
                            }), 3, indicator == null ? (Action<string>)null : (message) => indicator.Report(message), cts, null, false);
                        }
                    }
                }
            }
        }

        // Runs only after both sheets have been written, so both named sheets exist when they are
        // linked.
        CompareHyperlinks("List Permissions", "List Permission Details");
        

            // At this point sheetId has already been advanced past the summary sheet.
            var ret = sheetId;

        return ret;
        
        }
    }
}
