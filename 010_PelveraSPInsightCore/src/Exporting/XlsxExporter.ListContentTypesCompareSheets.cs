/*
 * Builds two linked comparison sheets for list content types in the xlsx export: a summary sheet
 * with one status label per group and a details sheet with content type properties.
 * ExportListContentTypes reads source list content types, their targets and unmatched targets into
 * one flat list of CompareListContentTypeViewModel rows, each marked by IsSource. It groups the
 * rows by ListUrl and content type name and makes two passes over the same groups. Each pass
 * starts its sheet with UpdateCompareDifferentSheet and adds later groups with
 * UpdateCompareSameSheet. The shared sheetId field goes up by one between the passes, and the
 * method returns the details sheet's id.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Data.SqlClient;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using RowType = Pelvera.SPInsight.Core.Compare.ViewModels.CompareListContentTypeViewModel;


namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Returns the sheetId that the details sheet used, which is one more than the value
        /// sheetId had on entry.
        /// </summary>
        private async Task<int> ExportListContentTypes()
        {
            try
            {
                // The context stays open for both passes, because the details pass still runs a
                // query for each group.
                using (var xEntities = new SharePointContext(connectionString))
                {
                    IList<CompareSourceListContentType> oSourceListContentTypes = new List<CompareSourceListContentType>();
                    IList<CompareTargetListContentType> oTargetListContentTypes = new List<CompareTargetListContentType>();
                    IList<string> oListContentTypeDifferences = new List<string>();
                    IList<string> oListContentTypeDifValues;
                    IList<string> contentTypeNames;
                    IList<bool> IsSameValues;
                    IList<CompareListContentTypeViewModel> oListContentTypes = new List<CompareListContentTypeViewModel>();
                    CompareListContentTypeViewModel oListContentTypeViewModels;


                    // Source rows are loaded read-only, with no change tracking. The
                    // TargetedListContentTypes of each loaded source row are read in the loop
                    // below.
                    oSourceListContentTypes = await xEntities.SourceListContentTypes.AsNoTracking().ToListAsync();

                    foreach (var item in oSourceListContentTypes)
                    {
                        // A source row is added with IsSource true and no Flag or Difference. Its
                        // matched targets are added right after it, so rows keep
                        // source-then-targets order.
                        oListContentTypeViewModels = new CompareListContentTypeViewModel();

                        oListContentTypeViewModels.ListId = item.ListId;
                        oListContentTypeViewModels.ListName = item.ListName;
                        oListContentTypeViewModels.ListUrl = item.ListUrl;
                        oListContentTypeViewModels.ListUniqueId = item.ListUniqueId;
                        oListContentTypeViewModels.ListContentTypeId = item.ListContentTypeId;
                        oListContentTypeViewModels.ListContentTypeName = item.ListContentTypeName;
                        oListContentTypeViewModels.ListContentTypeUniqueId = item.ListContentTypeUniqueId;
                        oListContentTypeViewModels.ParentWebUrl = item.ParentWebUrl;
                        oListContentTypeViewModels.ImageUrl = item.ImageUrl;
                        oListContentTypeViewModels.JobId = item.jobId;
                        oListContentTypeViewModels.IsSource = true;
                        oListContentTypes.Add(oListContentTypeViewModels);

                        // A source with no targets adds only its own row.
                        if (item.TargetedListContentTypes != null)
                        {
                            foreach (var itemDes in item.TargetedListContentTypes.ToList())
                            {
                                oListContentTypeViewModels = new CompareListContentTypeViewModel();

                                oListContentTypeViewModels.ListId = itemDes.ListId;
                                oListContentTypeViewModels.ListName = itemDes.ListName;
                                oListContentTypeViewModels.ListUrl = itemDes.ListUrl;
                                oListContentTypeViewModels.ListUniqueId = itemDes.ListUniqueId;
                                oListContentTypeViewModels.ListContentTypeId = itemDes.ListContentTypeId;
                                oListContentTypeViewModels.ListContentTypeName = itemDes.ListContentTypeName;
                                oListContentTypeViewModels.ListContentTypeUniqueId = itemDes.ListContentTypeUniqueId;
                                oListContentTypeViewModels.JobId = itemDes.jobId;
                                oListContentTypeViewModels.Flag = itemDes.Flag;
                                oListContentTypeViewModels.Difference = itemDes.Difference;
                                oListContentTypeViewModels.ParentWebUrl = itemDes.ParentWebUrl;
                                oListContentTypeViewModels.ImageUrl = itemDes.ImageUrl;
                                oListContentTypeViewModels.IsSource = false;
                                oListContentTypes.Add(oListContentTypeViewModels);
                            }
                        }

                    }

                    // Only targets with no source are loaded here. Targets that have a source were
                    // already added through their source, so no target is added twice.
                    oTargetListContentTypes = await xEntities.TargetListContentTypes.AsNoTracking().Where(m => m.SourceListContentType == null).ToListAsync();
                    foreach (var item in oTargetListContentTypes)
                    {
                        oListContentTypeViewModels = new CompareListContentTypeViewModel();

                        oListContentTypeViewModels.ListId = item.ListId;
                        oListContentTypeViewModels.ListName = item.ListName;
                        oListContentTypeViewModels.ListUrl = item.ListUrl;
                        oListContentTypeViewModels.ListUniqueId = item.ListUniqueId;
                        oListContentTypeViewModels.ListContentTypeId = item.ListContentTypeId;
                        oListContentTypeViewModels.ListContentTypeName = item.ListContentTypeName;
                        oListContentTypeViewModels.ListContentTypeUniqueId = item.ListContentTypeUniqueId;
                        oListContentTypeViewModels.JobId = item.jobId;
                        oListContentTypeViewModels.Flag = item.Flag;
                        oListContentTypeViewModels.Difference = item.Difference;
                        oListContentTypeViewModels.ParentWebUrl = item.ParentWebUrl;
                        oListContentTypeViewModels.ImageUrl = item.ImageUrl;
                        oListContentTypeViewModels.IsSource = false;
                        oListContentTypes.Add(oListContentTypeViewModels);

                    }

                    // A null ListUrl is kept in this distinct list but skipped by both loops
                    // below. The first row that is actually written starts each sheet through
                    // UpdateCompareDifferentSheet.
                    List<string> parentListUrl = oListContentTypes.Select(m => m.ListUrl).Distinct().ToList();
                    // Set after the first summary write, so that every later group goes through
                    // UpdateCompareSameSheet instead of starting a new sheet.
                    bool summarySheetStarted = false;

                    foreach (var url in parentListUrl)
                    {
                        if (url != null)
                        {
                            // Distinct names within one url become the groups. One name on one url
                            // is a single group, however many source and target rows share it.
                            oListContentTypeDifferences = oListContentTypes.Where(m => m.ListUrl == url).Select(m => m.ListContentTypeName).Distinct().ToList();
                                
                            foreach (var contentTypeName in oListContentTypeDifferences)
                            {
                                // Empty and null names are skipped, but they still count in
                                // oListContentTypeDifferences. The first-row check further down
                                // only looks at names that are written.
                                if (contentTypeName!="" && contentTypeName!=null)
                                {
                                    // A fresh list for each group holds the one status label that
                                    // is written with it: "Different", "Same" or "Details".
                                    contentTypeNames = new List<string>();
                                    // Holds the distinct IsSource values of the group: [true,
                                    // false] for mixed rows, [true] for source only, [false] for
                                    // target only. The group came from rows with this url and
                                    // name, so it is never empty.
                                    IsSameValues = oListContentTypes.Where(m => m.ListContentTypeName == contentTypeName && m.ListUrl == url).Select(m => m.IsSource).Distinct().ToList();
                                    // These are the group's Difference values in the order the
                                    // rows were added. The status check below reads this list, so
                                    // the padding applied to oFinalValue does not shift its
                                    // indexes.
                                    oListContentTypeDifValues = oListContentTypes.ToList().AsEnumerable().Where(m => m.ListContentTypeName == contentTypeName && m.ListUrl == url).Select(m => m.Difference).ToList<string>();
                                    List<CompareListContentTypeViewModel> query = oListContentTypes.ToList().AsEnumerable().Where(m => m.ListContentTypeName == contentTypeName && m.ListUrl == url).ToList<CompareListContentTypeViewModel>();
                                    // Holds the same values as oListContentTypeDifValues. This
                                    // copy is the one that gets padded and written.
                                    var oFinalValue = query.Select(m => m.Difference).ToList<string>();
                                    if (oFinalValue.Count > 0)
                                    {
                                        var oEmptyVal = new List<string>();
                                        var oFV = string.Empty;
                                        // A group with only target rows gets an empty string put
                                        // in front, and all but its first Difference is dropped.
                                        // For example, a single target row with Difference "Title"
                                        // is written as ["", "Title"].
                                        if (IsSameValues.Count <= 1 && IsSameValues[0] == false)
                                        {
                                            oEmptyVal.Add(oFV);
                                            oEmptyVal.Add(oFinalValue[0]);
                                            oFinalValue = oEmptyVal;
                                        }

                                        // The status label comes from the group's second row in
                                        // insertion order. With one row there is nothing to
                                        // compare, so the label is "Details".
                                        if (oListContentTypeDifValues.Count > 1)
                                        {
                                            // For example, a second row with Difference
                                            // "Title,Description" splits into 2 entries and gives
                                            // "Different". A null Difference gives "Same".
                                            if (oListContentTypeDifValues[1] != null)
                                            {
                                                int value = 0;
                                                // Empty entries are dropped (for example, "a,b"
                                                // gives 2 and "" gives 0), so an empty Difference
                                                // gives "Same", as a null Difference does.
                                                string[] DifValues = oListContentTypeDifValues[1].Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                                                value = DifValues.ToArray().Count();
                                                if (value > 0)
                                                {
                                                    contentTypeNames.Add("Different");
                                                }
                                                else
                                                {
                                                    contentTypeNames.Add("Same");
                                                }
                                            }
                                            else
                                            {
                                                contentTypeNames.Add("Same");
                                            }
                                        }
                                        else
                                        {
                                            // A single-row group, source only or target only,
                                            // lands here.
                                            contentTypeNames.Add("Details");
                                        }

                                        // The first name that is written starts the sheet
                                        // through UpdateCompareDifferentSheet. Every later
                                        // name is added to it through UpdateCompareSameSheet. Both
                                        // calls use the same sheetId, so they write to one sheet.
                                        if (!summarySheetStarted)
                                        {
                                            // The final true argument and the label list are
                                            // passed only in this summary pass. The details pass
                                            // passes null and false.
                                            UpdateCompareDifferentSheet<string>("List Content Types", sheetId, oFinalValue, SheetType.Details, indicator != null ? p => indicator($"Exporting {p}") : (Action<string>)null, cts, contentTypeNames, true);
                                            summarySheetStarted = true;
                                        }
                                        else
                                        {
                                            // Appends this group to the summary sheet that the
                                            // first write started.
                                            UpdateCompareSameSheet<string>("List Content Types", sheetId, oFinalValue, SheetType.Details, indicator != null ? p => indicator($"Exporting {p}") : (Action<string>)null, cts, contentTypeNames, true);
                                        }
                                    }
                                }
                            }
                        }
                    }
                    // The details sheet takes the next id, so the two passes never write to the
                    // same sheet.
                    sheetId++;
                    // Starts the details sheet on the first group that has detail rows. Groups
                    // whose lookup finds nothing do not count.
                    bool detailsSheetStarted = false;

                    foreach (var url in parentListUrl)
                    {
                        string listUrl;
                        if (url != null)
                        {
                            listUrl = url;
                            // The groups are rebuilt the same way as in the summary pass, so both
                            // sheets follow the same url and name order.
                            oListContentTypeDifferences = oListContentTypes.Where(m => m.ListUrl == url).Select(m => m.ListContentTypeName).Distinct().ToList();
                            foreach (var contentTypeName in oListContentTypeDifferences)
                            {
                                if (contentTypeName != "" && contentTypeName != null)
                                {
                                    // These copies hold the name and url of the current group.
                                    string clistContentTypeName = contentTypeName;
                                    // Same source/target marker as in the summary pass. It decides
                                    // whether the detail rows are padded.
                                    var IsSameVal = oListContentTypes.Where(m => m.ListContentTypeName == contentTypeName && m.ListUrl == url).Select(m => m.IsSource).Distinct().ToList();

                                    // The unique ids of all rows in the group are gathered and
                                    // then looked up in ListContentTypes in a single query.
                                    var contentTypeuniqueId = oListContentTypes.Where(m => m.ListContentTypeName == contentTypeName && m.ListUrl == url).Select(m => m.ListContentTypeUniqueId).Distinct().ToList();
                                    // One database round trip runs for each group. The Contains
                                    // list becomes an IN filter on uniqueId.
                                    var oListContentTypeUniqueIdFirst = await xEntities.ListContentTypes.AsNoTracking()
                                                                        .Where(m => contentTypeuniqueId.Contains(m.uniqueId)).ToListAsync();
                                    List<ListContentType> oListContentTypeDetails = oListContentTypeUniqueIdFirst;
                                    // A group whose unique ids match no ListContentTypes rows
                                    // writes nothing to the details sheet.
                                    if (oListContentTypeDetails.Count > 0)
                                    {
                                        var oEmptyVal = new List<ListContentType>();
                                        var oFV = new ListContentType();
                                        // For a target-only group, a blank ListContentType goes
                                        // first and only the first looked-up row is kept, so the
                                        // details line up the same way as the padded summary
                                        // values.
                                        if (IsSameVal.Count <= 1 && IsSameVal[0] == false)
                                        {
                                            oEmptyVal.Add(oFV);
                                            oEmptyVal.Add(oListContentTypeDetails[0]);
                                            oListContentTypeDetails = oEmptyVal;
                                        }

                                        if (!detailsSheetStarted)
                                        {
                                            detailsSheetStarted = true;
                                            // Starts the details sheet. Each ListContentType is
                                            // mapped to a ContentTypeViewModel with the listed
                                            // properties.
                                            UpdateCompareDifferentSheet<ContentTypeViewModel>("List Content Type Details", sheetId, oListContentTypeDetails.Select(m => new ContentTypeViewModel()
                                            {
                                                ID = m.id,
                                                ListID = m.baseListId,
                                                ContentTypeId = m.ContentTypeId,
                                                Name = m.Name,
                                                Description = m.Description,
                                                isRenamed = m.isRenamed,
                                                isDeleted = m.isDeleted,
                                                isHidden = m.isHidden,
                                                isNewlyCreated = m.isNewlyCreated,
                                                isReadOnly = m.isReadOnly,
                                                jobId = m.jobId,
                                                isSealed = m.isSealed
                                            })
                                                    , SheetType.Details, indicator != null ? p => indicator($"Exporting {p}") : (Action<string>)null, cts, null, false);

                                        }
                                        else
                                        {
                                            // Appends later groups to the details sheet with the
                                            // same property mapping as the first write.
                                            UpdateCompareSameSheet<ContentTypeViewModel>("List Content Type Details", sheetId, oListContentTypeDetails.Select(m => new ContentTypeViewModel()
                                            {
                                                ID = m.id,
                                                ListID = m.baseListId,
                                                ContentTypeId = m.ContentTypeId,
                                                Name = m.Name,
                                                Description = m.Description,
                                                isRenamed = m.isRenamed,
                                                isDeleted = m.isDeleted,
                                                isHidden = m.isHidden,
                                                isNewlyCreated = m.isNewlyCreated,
                                                isReadOnly = m.isReadOnly,
                                                jobId = m.jobId,
                                                isSealed = m.isSealed
                                            })
                                                , SheetType.Details, indicator != null ? p => indicator($"Exporting {p}") : (Action<string>)null, cts, null, false);
                                        }
                                    }
                                }
                            }
                        }
                    }
                    // Called after both passes finish, with the two sheet names used above.
                    CompareHyperlinks("List Content Types", "List Content Type Details");
                }
            }
            catch
            {
                // Rethrows with the original stack trace. By this point the using block has
                // already disposed the context.
                throw;
            }

            // Because sheetId was raised once, this is the details sheet's id.
            return sheetId;
        }
    }
}
