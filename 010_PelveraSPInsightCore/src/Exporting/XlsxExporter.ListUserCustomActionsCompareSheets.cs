/*
 * Builds two worksheets from the stored list user custom action comparison: a compare sheet and a
 * details sheet. Source rows, each followed by its targeted rows, and then target rows with no
 * source are flattened into one list of CompareUserCustomActionViewModel. That list is grouped by
 * list URL and then by action name, in first-seen order, and each group is written once to the
 * compare sheet (sheetId) with a "Different", "Same" or "Details" label. The same groups are then
 * walked again to load full UserCustomAction records by unique id for the details sheet (sheetId +
 * 1). Both sheet names go to CompareHyperlinks, and the details sheet id is returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Data.Entity;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Returns the id of the details sheet, which is one more than the sheetId passed in,
        /// whether or not any group was written.
        /// </summary>
        public async Task<int> ExportUserCustomActions(int sheetId, CancellationToken cts)
        {
            #region Compare Sheet


            // Loaded without change tracking because the rows are only read and copied into view
            // models.
            var sourceUserCustomActionList = await ObjContext.SourceListUserCustomActions.AsNoTracking().ToListAsync();
            // Flat working list shared by both regions. Its order matters: each source row is
            // followed directly by its own targeted rows, and all unmatched target rows come at
            // the end.
            var compareUserCustomActionList = new List<CompareUserCustomActionViewModel>();
            foreach (var s in sourceUserCustomActionList)
            {
                // Source rows get IsSource true and no Flag or Difference; those two fields come
                // only from target rows.
                var item = new CompareUserCustomActionViewModel
                {
                    ListId = s.ListId,
                    ListName = s.ListName,
                    ListUrl = s.ListUrl,
                    ListUniqueId = s.ListUniqueId,
                    UserCustomActionId = s.UserCustomActionId,
                    UserCustomActionName = s.UserCustomActionName,
                    UserCustomActionUniqueId = s.UserCustomActionUniqueId,
                    ParentWebUrl = s.ParentWebUrl,
                    ImageUrl = s.ImageUrl,
                    JobId = s.jobId,
                    IsSource = true
                };
                compareUserCustomActionList.Add(item);
                // A source with no targeted collection adds only its own row, so its group may
                // hold a single entry and be labelled "Details" further down.
                if (s.TargetedUserCustomActions != null)
                {
                    // Each target linked to this source is added right after it, which is what
                    // lets differenceList[1] further down read the first target's Difference.
                    foreach (var t in s.TargetedUserCustomActions.ToList())
                    {
                        var targetItem = new CompareUserCustomActionViewModel
                        {
                            ListId = t.ListId,
                            ListName = t.ListName,
                            ListUrl = t.ListUrl,
                            ListUniqueId = t.ListUniqueId,
                            UserCustomActionId = t.UserCustomActionId,
                            UserCustomActionName = t.UserCustomActionName,
                            UserCustomActionUniqueId = t.UserCustomActionUniqueId,
                            JobId = t.jobId,
                            Flag = t.Flag,
                            Difference = t.Difference,
                            ParentWebUrl = t.ParentWebUrl,
                            ImageUrl = t.ImageUrl,
                            IsSource = false
                        };
                        compareUserCustomActionList.Add(targetItem);
                    }
                }
            }
            // Target actions with no SourceUserCustomAction have no source counterpart, so they
            // can't appear in the loop above and are added here as target-only rows.
            var targetNewUserCustomActionList = await (from m in ObjContext.TargetListUserCustomActions.AsNoTracking() where m.SourceUserCustomAction == null select m).ToListAsync();
            foreach (var t in targetNewUserCustomActionList.ToList())
            {
                var customActionItem = new CompareUserCustomActionViewModel
                {
                    ListId = t.ListId,
                    ListName = t.ListName,
                    ListUrl = t.ListUrl,
                    ListUniqueId = t.ListUniqueId,
                    UserCustomActionId = t.UserCustomActionId,
                    UserCustomActionName = t.UserCustomActionName,
                    UserCustomActionUniqueId = t.UserCustomActionUniqueId,
                    JobId = t.jobId,
                    Flag = t.Flag,
                    Difference = t.Difference,
                    ParentWebUrl = t.ParentWebUrl,
                    ImageUrl = t.ImageUrl,
                    IsSource = false
                };
                compareUserCustomActionList.Add(customActionItem);

            }
            var listUrlList = new List<string>();
            // Distinct list URLs in first-seen order; both regions loop over this same list, so
            // groups appear in the same order on both sheets.
            listUrlList = compareUserCustomActionList.Select(m => m.ListUrl).Distinct().ToList();
            var isFirstCompareGroup = true;
            foreach (var listUrl in listUrlList)
            {
                // Rows with a null ListUrl are never written to either sheet.
                if (listUrl != null)
                {
                    var getUserCustomActionBasedOnListUrl = compareUserCustomActionList.Where(m => m.ListUrl == listUrl);
                    var customActionList = new List<string>();
                    // Distinct action names inside this list, so an action with several source or
                    // target rows still produces one group.
                    customActionList = getUserCustomActionBasedOnListUrl.Select(m => m.UserCustomActionName).Distinct().ToList();
                    foreach (var action in customActionList)
                    {
                        // Null and empty action names are skipped, so their rows are never
                        // exported.
                        if (action != "" && action != null)
                        {
                            var userCustomActionCompareLists = new List<string>();
                            // This query filters by action name and list URL.
                            var isnewUserCustomAction = compareUserCustomActionList.Where(m => m.UserCustomActionName == action && m.ListUrl == listUrl).Select(m => m.IsNewUserCustomAction).Distinct().ToList();
                            // Difference of every row in the group, in list order. Index 0 is
                            // usually the source row, which has no Difference, and index 1 the
                            // first matching target row.
                            var differenceList = compareUserCustomActionList.ToList().Where(m => m.UserCustomActionName == action && m.ListUrl == listUrl).AsEnumerable().Select(m => m.Difference).ToList();
                            // Keeps the source rows plus any target rows whose Flag equals
                            // Constants.New. Other target rows only feed the status label, not the
                            // written rows.
                            var getSourceUserCustomActionBasedOnUserCustomAction = compareUserCustomActionList.ToList().AsEnumerable().Where(m => (m.UserCustomActionName == action && m.ListUrl == listUrl && m.IsSource == true) || (m.UserCustomActionName == action && m.ListUrl == listUrl && m.IsSource == false && m.Flag == Constants.New)).ToList();

                            var sheetData = getSourceUserCustomActionBasedOnUserCustomAction.Select(m => new CompareUserCustomActionExportModel()
                            {
                                ListName = m.ListName,
                                UserCustomActionName = m.UserCustomActionName,
                                ParentWebUrl = m.ParentWebUrl,
                                Flag = m.Flag,
                                Difference = m.Difference
                            }).ToList();
                            // A group that has only target rows without that flag gives no sheet
                            // data and is skipped entirely, with no label.
                            if (sheetData.Count > 0)
                            {
                                var tempSheetData = new List<CompareUserCustomActionExportModel>();
                                var headerRow = new CompareUserCustomActionExportModel();
                                // sheetData is non-empty here, so the group has at least one row
                                // and index 0 exists. When the only distinct IsNewUserCustomAction
                                // value is false, the rows become an empty export model followed
                                // by just the first row, and any further rows are dropped.
                                if (isnewUserCustomAction.Count <= 1 && isnewUserCustomAction[0] == false)
                                {
                                    tempSheetData.Add(headerRow);
                                    tempSheetData.Add(sheetData[0]);
                                    sheetData = tempSheetData;
                                }
                                // With two or more rows the label comes from the second row's
                                // Difference. For example, source then target with "Title" gives
                                // "Different", and a null Difference gives "Same".
                                if (differenceList.Count > 1)
                                {
                                    if (differenceList[1] != null)
                                    {
                                        // Empty entries are dropped, so an empty Difference counts
                                        // as "Same". For example, "" gives 0, and
                                        // "Title,Location" gives 2.
                                        var differenceCount = differenceList[1].Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).ToArray().Count();
                                        if (differenceCount > 0)
                                        {
                                            userCustomActionCompareLists.Add("Different");
                                        }
                                        else
                                        {
                                            userCustomActionCompareLists.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        userCustomActionCompareLists.Add("Same");
                                    }
                                }
                                else
                                {
                                    // A group with a single row, such as a source with no targets
                                    // or a target-only action, gets "Details" instead of a
                                    // comparison result.
                                    userCustomActionCompareLists.Add("Details");
                                }
                                // Only the first group written goes through
                                // UpdateCompareDifferentSheet. Every later group is appended with
                                // UpdateCompareSameSheet, which points to the first call setting
                                // up the sheet that the later calls add to.
                                if (isFirstCompareGroup)
                                {
                                    isFirstCompareGroup = false;
                                    // The progress callback is built only when indicator is not
                                    // null; otherwise null is passed. The label list and true go
                                    // with the rows on this sheet only, while the details sheet
                                    // passes null and false.
                                    UpdateCompareDifferentSheet("List User Custom Actions", sheetId, sheetData, SheetType.HeaderWithDetails, indicator != null ? new Action<string>(message => indicator.Report(new ProgressMessage() { Text = message })) : null, cts, userCustomActionCompareLists, true, null);
                                }
                                else
                                {
                                    // Later groups go to the same sheet id with 1 as the extra
                                    // argument and the same label and progress handling.
                                    UpdateCompareSameSheet("List User Custom Actions", sheetId, sheetData, 1, indicator != null ? new Action<string>(message => indicator.Report(new ProgressMessage() { Text = message })) : null, cts, userCustomActionCompareLists, true, null);
                                }
                            }

                        }
                    }
                }
            }
            // The details sheet takes the next id, and this incremented value is the one returned.
            sheetId = sheetId + 1;
            #endregion

            #region Details Sheet
            // Separate first-group flag, so the details sheet is started by its own first written
            // group and not by the compare sheet's.
            var isFirstDetailsGroup = true;
            foreach (var listUrl in listUrlList)
            {
                if (listUrl != null)
                {
                    var getUserCustomActionBasedOnListUrl = compareUserCustomActionList.Where(m => m.ListUrl == listUrl);
                    var customActionList = new List<string>();
                    customActionList = getUserCustomActionBasedOnListUrl.Select(m => m.UserCustomActionName).Distinct().ToList();
                    foreach (var action in customActionList)
                    {
                        if (action != "" && action != null)
                        {
                            // Same grouping test as the compare region, so the
                            // header-plus-first-row reduction applies to the same groups on both
                            // sheets.
                            var isnewUserCustomAction = compareUserCustomActionList.Where(m => m.UserCustomActionName == action && m.ListUrl == listUrl).Select(m => m.IsNewUserCustomAction).Distinct().ToList();
                            // Unique ids of every row in the group, source and target alike, which
                            // can pull in more records than the compare sheet showed.
                            var listUserCustomActionUniqueIds = compareUserCustomActionList.Where(m => m.ListUrl == listUrl && m.UserCustomActionName == action).Select(m => m.UserCustomActionUniqueId).ToList().Distinct().ToList();
                            // One database query per group. The Contains filter over the id list
                            // is turned into a set test by Entity Framework, and records are read
                            // without tracking.
                            var getlistUserCustomActionBasedOnlistUrl = await ObjContext.UserCustomActions.AsNoTracking().Where(m => listUserCustomActionUniqueIds.Contains(m.uniqueId)).ToListAsync();
                            // Groups whose ids match no UserCustomAction record are skipped, so a
                            // group can appear on the compare sheet but not here.
                            if (getlistUserCustomActionBasedOnlistUrl.Count > 0)
                            {
                                var tempListUserCustomAction = new List<UserCustomAction>();
                                var headerUserCustomAction = new UserCustomAction();
                                // Groups that pass this test get an empty UserCustomAction ahead
                                // of only the first loaded record.
                                if (isnewUserCustomAction.Count <= 1 && isnewUserCustomAction[0] == false)
                                {
                                    tempListUserCustomAction.Add(headerUserCustomAction);
                                    tempListUserCustomAction.Add(getlistUserCustomActionBasedOnlistUrl[0]);
                                    getlistUserCustomActionBasedOnlistUrl = tempListUserCustomAction;
                                }
                                // The first group written starts the details sheet and later
                                // groups append to it. The 3 passed in the else branch differs
                                // from the 1 used on the compare sheet.
                                if (isFirstDetailsGroup)
                                {
                                    isFirstDetailsGroup = false;
                                    // Each record is projected to UserCustomActionViewModel, with
                                    // contextWebUrl shown as ParentWebUrl. The projection is
                                    // passed without being materialized.
                                    UpdateCompareDifferentSheet("List User Custom Action Details", sheetId, getlistUserCustomActionBasedOnlistUrl.Select(m => new UserCustomActionViewModel()
                                    {
                                        Name = m.name,
                                        ItemName = m.itemName,
                                        Location = m.location,
                                        Sequence = m.sequence,
                                        Title = m.title,
                                        ParentWebUrl = m.contextWebUrl,
                                        Scope=m.scope,
                                        scopeUrl=m.scopeUrl
                                    }), SheetType.HeaderWithDetails, indicator != null ? new Action<string>(message => indicator.Report(new ProgressMessage() { Text = message })) : null, cts, null, false, null);
                                }
                                else
                                {
                                    // Appends later groups to the details sheet with the same
                                    // projection and no label list.
                                    UpdateCompareSameSheet("List User Custom Action Details", sheetId, getlistUserCustomActionBasedOnlistUrl.Select(m => new UserCustomActionViewModel()
                                    {
                                        Name = m.name,
                                        ItemName = m.itemName,
                                        Location = m.location,
                                        Sequence = m.sequence,
                                        Title = m.title,
                                        ParentWebUrl = m.contextWebUrl,
                                        Scope = m.scope,
                                        scopeUrl = m.scopeUrl
                                    }), 3, indicator != null ? new Action<string>(message => indicator.Report(new ProgressMessage() { Text = message })) : null, cts, null, false, null);
                                }

                            }
                        }

                    }
                }
            }

            // Called only after both sheets are fully written, with the exact names used in the
            // calls above, so any change to those names must be made in both places.
            CompareHyperlinks("List User Custom Actions", "List User Custom Action Details");
            return sheetId;
            #endregion
        }
    }
}
