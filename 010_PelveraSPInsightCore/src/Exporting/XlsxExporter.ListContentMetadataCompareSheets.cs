/*
 * Builds two comparison worksheets for list content metadata from database rows and writes them
 * through the exporter's shared sheet writers. Source rows and their paired targets are flattened
 * into one view-model list, unpaired targets are appended, and the list is then grouped by list
 * URL and metadata name. The first pass writes each group's rows with a Different, Same or Details
 * message to the sheet at sheetId. The second pass loads the matching field-level rows into the
 * sheet at sheetId plus one. In each pass the first group goes through UpdateCompareDifferentSheet
 * and later groups through UpdateCompareSameSheet, and CompareHyperlinks is called last, after
 * both passes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Entity;
using System.Data.SqlClient;
using System.Threading;
using System.Threading.Tasks;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using X15 = DocumentFormat.OpenXml.Office2013.Excel;
using X14 = DocumentFormat.OpenXml.Office2010.Excel;
using X12ac = DocumentFormat.OpenXml.Office2013.ExcelAc;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Compare.DataModels;
using SP = Microsoft.SharePoint.Client;

#pragma warning disable 0169, 0414, 0612

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {

        /// <summary>
        /// Reads all data through dbContext with AsNoTracking, so nothing loaded here is tracked
        /// for saving. The returned value is the incoming sheetId plus one, the id used for the
        /// details sheet, and cts is only forwarded to the sheet writers.
        /// </summary>
        private async Task<int> ExportListContentMetadataCompareAsync(int sheetId, CancellationTokenSource cts)
        {
          
            List<CompareSourceListCotentMetadata> sourceRelstCompareResults;
            // Loads every source row in one query; all later grouping runs in memory over the list
            // built from it.
            sourceRelstCompareResults = await this.dbContext.SourceListContentMetadatas.AsNoTracking().ToListAsync();

            // Flat list that every later filter reads: each source row is followed by its targets,
            // then the unpaired targets come last, and Where keeps this order inside each group.
            List<CompareListContentMetadataViewModel> sourceListContentMetadataComparisonResults = new List<CompareListContentMetadataViewModel>();
            foreach (var item in sourceRelstCompareResults)
            {
                CompareListContentMetadataViewModel sourceMetadata = new CompareListContentMetadataViewModel();
                sourceMetadata.ListId = item.ListId;
                sourceMetadata.ListName = item.ListName;
                sourceMetadata.ListUrl = item.ListUrl;
                sourceMetadata.ListUniqueId = item.ListUniqueId;
                sourceMetadata.ListContentMetadataId = item.ListContentMetadataId;
                sourceMetadata.ListContentMetadataName = item.ListContentMetadataName;
                sourceMetadata.ListContentMetadataUniqueId = item.ListContentMetadataUniqueId;
                sourceMetadata.ParentWebUrl = item.ParentWebUrl;
                sourceMetadata.ImageUrl = item.ImageUrl;
                sourceMetadata.JobId = item.jobId;
                sourceMetadata.ContentType = item.ContentType;
                // Source rows leave Flag and Difference unset; IsSource is what the groups below
                // use to tell a target-only group apart.
                sourceMetadata.IsSource = true;

                sourceListContentMetadataComparisonResults.Add(sourceMetadata);

                // Targets are read only when the navigation collection is not null; a source with
                // none still contributes its own row.
                if (item.TargetedListContentMetadatas != null)
                {
                    // Each paired target becomes its own row right after its source, carrying the
                    // Flag and Difference that the summary message later reads.
                    foreach (var targetingSet in item.TargetedListContentMetadatas.ToList())
                    {
                        CompareListContentMetadataViewModel targetMetadata = new CompareListContentMetadataViewModel();
                        targetMetadata.ListId = targetingSet.ListId;
                        targetMetadata.ListName = targetingSet.ListName;
                        targetMetadata.ListUrl = targetingSet.ListUrl;
                        targetMetadata.ListUniqueId = targetingSet.ListUniqueId;
                        targetMetadata.ListContentMetadataId = targetingSet.ListContentMetadataId;
                        targetMetadata.ListContentMetadataName = targetingSet.ListContentMetadataName;
                        targetMetadata.ListContentMetadataUniqueId = targetingSet.ListContentMetadataUniqueId;
                        targetMetadata.JobId = targetingSet.jobId;
                        targetMetadata.Flag = targetingSet.Flag;
                        targetMetadata.Difference = targetingSet.Difference;
                        targetMetadata.ParentWebUrl = targetingSet.ParentWebUrl;
                        targetMetadata.ImageUrl = targetingSet.ImageUrl;
                        targetMetadata.ContentType = targetingSet.ContentType;
                        targetMetadata.IsSource = false;
                        sourceListContentMetadataComparisonResults.Add(targetMetadata);
                    }
                }
            }


            List<CompareTargetListContentMetadata> unComparedTargetResults;
            // Targets whose SourceListContentMetadata is null are not reached by the loop above,
            // so they are added here as target-only rows.
            unComparedTargetResults = await this.dbContext.TargetListContentMetadatas.AsNoTracking().Where(m=>m.SourceListContentMetadata == null).ToListAsync();

            foreach (var item in unComparedTargetResults.ToList())
            {
                CompareListContentMetadataViewModel targetMetadata = new CompareListContentMetadataViewModel();
                targetMetadata.ListId = item.ListId;
                targetMetadata.ListName = item.ListName;
                targetMetadata.ListUrl = item.ListUrl;
                targetMetadata.ListUniqueId = item.ListUniqueId;
                targetMetadata.ListContentMetadataId = item.ListContentMetadataId;
                targetMetadata.ListContentMetadataName = item.ListContentMetadataName;
                targetMetadata.ListContentMetadataUniqueId = item.ListContentMetadataUniqueId;
                targetMetadata.JobId = item.jobId;
                targetMetadata.Flag = item.Flag;
                targetMetadata.Difference = item.Difference;
                targetMetadata.ParentWebUrl = item.ParentWebUrl;
                targetMetadata.ImageUrl = item.ImageUrl;
                targetMetadata.ContentType = item.ContentType;

                targetMetadata.IsSource = false;
                sourceListContentMetadataComparisonResults.Add(targetMetadata);
            }

            List<string> ListUrl = new List<string>();
            List<string> listContentMetadata = new List<string>();
            // One entry per distinct list URL across source and target rows; null or empty values
            // can appear and are filtered by the loops below.
            ListUrl = sourceListContentMetadataComparisonResults.Select(m => m.ListUrl).Distinct().ToList();
            // These flags route only the first group of each pass to UpdateCompareDifferentSheet;
            // they are never reset, so that happens once per pass.
            bool summarySheetCreated = false;
            bool detailsSheetCreated = false;

            foreach (var url in ListUrl)
            {
                // This pass skips both null and empty URLs.
                if (url != null && url != "")
                {
                    // Distinct metadata names under this URL; each URL and name pair forms one
                    // comparison group.
                    listContentMetadata = sourceListContentMetadataComparisonResults.Where(m => string.Equals(m.ListUrl, url)).Select(m => m.ListContentMetadataName).Distinct().ToList();
                    foreach (var metaName in listContentMetadata)
                    {
                        if (metaName != "" && metaName != null)
                        {

                            // Distinct IsSource values of the group, so the result is [true],
                            // [false] or both; just [false] means the group holds only target
                            // rows.
                            List<bool> IsSource = sourceListContentMetadataComparisonResults.Where(m => string.Equals(m.ListUrl, url) && string.Equals(m.ListContentMetadataName, metaName)).Select(m => m.IsSource).Distinct().ToList();
                            // One Difference per row in group order, not distinct, so index 1 is
                            // the second row of the group.
                            List<string> difference = sourceListContentMetadataComparisonResults.ToList().Where(m => string.Equals(m.ListUrl, url) && string.Equals(m.ListContentMetadataName, metaName)).AsEnumerable().Select(m => m.Difference).ToList();

                            List<CompareListContentMetadataViewModel> compareResult = sourceListContentMetadataComparisonResults.ToList().Where(m => string.Equals(m.ListUrl, url) && string.Equals(m.ListContentMetadataName, metaName)).AsEnumerable().ToList();
                            // Export rows mirror the group one to one; the sheet writers take this
                            // export model rather than the view model.
                            List<CompareListContentMetadataExportModel> compareRows = compareResult.Select(m => new CompareListContentMetadataExportModel()
                            {
                                Id = m.Id,
                                ListId = m.ListId,
                                ListName = m.ListName,
                                ListUrl = m.ListUrl,
                                ListUniqueId = m.ListUniqueId,
                                ListContentMetadataId = m.ListContentMetadataId,
                                ListContentMetadataName = m.ListContentMetadataName,
                                ListContentMetadataUniqueId = m.ListContentMetadataUniqueId,
                                JobId = m.JobId,
                                Flag = m.Flag,
                                Difference = m.Difference,
                                ParentWebUrl = m.ParentWebUrl,
                                ImageUrl = m.ImageUrl,
                                ContentType = m.ContentType,
                                IsSource = m.IsSource

                            }).ToList();

                            // Exactly one of the three branches below adds an entry, so Message
                            // holds one value for every group that has rows.
                            List<string> Message = new List<string>();

                            // A group found through a non-empty name has at least one row, so
                            // IsSource is non-empty when IsSource[0] is read below.
                            if (compareRows.Count > 0)
                            {
                                List<CompareListContentMetadataExportModel> compareMetaData = new List<CompareListContentMetadataExportModel>();
                                CompareListContentMetadataExportModel comparemd = new CompareListContentMetadataExportModel();
                                // For a target-only group the rows are replaced by a blank export
                                // model followed by the first target row, putting the target in
                                // the second position. Example: two unpaired targets sharing URL
                                // and name give [blank, first target], and the second target is
                                // not passed on.
                                if (IsSource.Count <= 1 && IsSource[0] == false)
                                {
                                    compareMetaData.Add(comparemd);
                                    compareMetaData.Add(compareRows[0]);
                                    compareRows = compareMetaData;
                                }

                                // With two or more rows the second row's Difference decides the
                                // message, and a single-row group gets Details. difference was
                                // taken before any padding above, so it still reflects the group's
                                // own rows.
                                if (difference.Count > 1)
                                {
                                    if (difference[1] != null)
                                    {
                                        // Difference is treated as a comma-separated list: "Title"
                                        // splits into 1 element and "Title,Modified" into 2, and
                                        // both are reported as Different.
                                        int index = difference[1].Split(',').ToArray().Count();

                                        if (index > 0)
                                        {
                                            Message.Add("Different");
                                        }
                                        else
                                        {
                                            Message.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        // A null Difference on the second row is reported as Same.
                                        Message.Add("Same");
                                    }
                                }
                                else
                                {
                                    Message.Add("Details");
                                }
                                #region Create_Metadata_Sheet
                                // Only the first group written goes through
                                // UpdateCompareDifferentSheet with the sheet id. Every later group
                                // is passed to UpdateCompareSameSheet. The order of ListUrl and
                                // listContentMetadata therefore decides which group is written
                                // first.
                                if (!summarySheetCreated)
                                {
                                    summarySheetCreated = true;
                                    // The indicator's ExportProgressPercentage is passed as the
                                    // progress callback only when an indicator exists, otherwise
                                    // null is passed. Only this summary pass sends a Message list
                                    // and true; the details pass sends null and false.
                                    this.UpdateCompareDifferentSheet("List Content Metadata", sheetId, compareRows, SheetType.ListContentMetadata, indicator != null ? this.indicator.ExportProgressPercentage : (Action<string>)(null), cts, Message, true);
                                }
                                else
                                {
                                    // Later groups reuse the same title and sheetId as the first
                                    // group.
                                    this.UpdateCompareSameSheet("List Content Metadata", sheetId, compareRows, 1, indicator != null ? this.indicator.ExportProgressPercentage : (Action<string>)(null), cts, Message, true);
                                }
                                #endregion Create_Metadata_Sheet
                            }

                        }
                    }
                }
            }

            // The details sheet takes the next id; sheetId is not incremented again, so the caller
            // gets back the details sheet's id.
            sheetId++;
            foreach (var url in ListUrl)
            {
                // Unlike the first pass only null is skipped here, so an empty URL still forms
                // groups, matched by exact string equality.
                if (url != null)
                {

                    // Names are recomputed from the same URL list and filter, so groups are
                    // visited in the same order as in the first pass, apart from the empty URL
                    // that only this pass visits.
                    listContentMetadata = sourceListContentMetadataComparisonResults.Where(m => string.Equals(m.ListUrl, url)).Select(m => m.ListContentMetadataName).Distinct().ToList();
                    foreach (var metaName in listContentMetadata)
                    {
                        if (metaName != "" && metaName != null)
                        {
                            List<bool> IsSource = sourceListContentMetadataComparisonResults.Where(m => string.Equals(m.ListUrl, url) && string.Equals(m.ListContentMetadataName, metaName)).Select(m => m.IsSource).Distinct().ToList();

                            // Distinct ListContentMetadataUniqueId values of the group; they
                            // select which field-level rows are loaded for it.
                            List<int> listContentMetadataUniqueId = sourceListContentMetadataComparisonResults.Where(m => string.Equals(m.ListUrl, url) && string.Equals(m.ListContentMetadataName, metaName)).Select(m => m.ListContentMetadataUniqueId).Distinct().ToList();

                            List<ListContentMetaData> listContentMetadatacompareResult;
                            // One query per group; Contains over the in-memory id list is
                            // translated by Entity Framework into an IN filter on uniqueId.
                            listContentMetadatacompareResult = await this.dbContext.ListItemMetaDatas.AsNoTracking().Where(m => listContentMetadataUniqueId.Contains(m.uniqueId)).ToListAsync();

                            // Groups with no matching field-level rows write nothing to the
                            // details sheet.
                            if (listContentMetadatacompareResult.Count > 0)
                            {
                                List<ListContentMetaData> listMetaData = new List<ListContentMetaData>();
                                ListContentMetaData listmd = new ListContentMetaData();
                                // Same target-only padding as in the summary pass: a blank
                                // ListContentMetaData goes first and only the first loaded row
                                // follows it.
                                if (IsSource.Count <= 1 && IsSource[0] == false)
                                {
                                    listMetaData.Add(listmd);
                                    listMetaData.Add(listContentMetadatacompareResult[0]);
                                    listContentMetadatacompareResult = listMetaData;
                                }

                                #region Create_MetadataDetails_Sheet
                                // Follows the same first-group rule as the difference sheet, but
                                // for the details sheet.
                                if (!detailsSheetCreated)
                                {
                                    detailsSheetCreated = true;
                                    // Each loaded row is projected into the view model the writer
                                    // takes; JobItemErrorId and several string fields are fixed to
                                    // null or the empty string rather than copied from the row. A
                                    // blank padding row maps to its default values.
                                    this.UpdateCompareDifferentSheet("List Content Metadata Details", sheetId, listContentMetadatacompareResult.Select(m => new ListItemMetaDataViewModel
                                    {
                                        Id = m.id,
                                        ListId = m.listId,
                                        ListUrl = m.listUrl,
                                        ListName = m.listName,
                                        itemId = m.itemId,
                                        FieldId = m.fieldId,
                                        FieldInternalName = m.fieldInternalName,
                                        FieldTitle = m.fieldTitle,
                                        FieldTypeAsString = m.fieldTypeAsString,
                                        Value = m.Value,
                                        UniqueId = m.uniqueId,
                                        QueryName = m.queryName,
                                        IsValueUpdated = m.isValueUpdated,
                                        SetBy = m.setBy,
                                        CreatedBy = m.createdBy,
                                        ModifiedBy = m.modifiedBy,
                                        CreatedAtSource = m.createdAtSource,
                                        ModifiedAtSource = m.modifiedAtSource,
                                        JobId = m.jobId,
                                        JobItemId = m.jobItemId,
                                        JobItemErrorId = null,
                                        ContentType = m.contentType,
                                        ContentRoutingOption = "",
                                        TargetFolderUrl = m.targetFolderUrl,
                                        FieldMetaDataType = m.fieldMetaDataType,
                                        TargetFileLeafName = m.targetFileLeafName,
                                        TargetLibraryName = m.targetLibraryName,
                                        TargetStatus = "",
                                        TargetItemUniqueId = m.targetItemUniqueId,
                                        TargetModifiedAt = m.targetModifiedAt,
                                        TempValue = m.value,
                                        TempFieldMetaDataType = m.fieldMetaDataType,
                                        ContentMigrationType = "",
                                        ListImageUrl = ""
                                    }), SheetType.ListContentMetadata, indicator != null ? this.indicator.ExportProgressPercentage : (Action<string>)(null), cts, null, false);
                                }
                                else
                                {
                                    // Same projection as above for later groups, written under the
                                    // same title and sheetId as the first details group.
                                    this.UpdateCompareSameSheet("List Content Metadata Details", sheetId, listContentMetadatacompareResult.Select(m => new ListItemMetaDataViewModel
                                    {
                                        Id = m.id,
                                        ListId = m.listId,
                                        ListUrl = m.listUrl,
                                        ListName = m.listName,
                                        itemId = m.itemId,
                                        FieldId = m.fieldId,
                                        FieldInternalName = m.fieldInternalName,
                                        FieldTitle = m.fieldTitle,
                                        FieldTypeAsString = m.fieldTypeAsString,
                                        Value = m.Value,
                                        UniqueId = m.uniqueId,
                                        QueryName = m.queryName,
                                        IsValueUpdated = m.isValueUpdated,
                                        SetBy = m.setBy,
                                        CreatedBy = m.createdBy,
                                        ModifiedBy = m.modifiedBy,
                                        CreatedAtSource = m.createdAtSource,
                                        ModifiedAtSource = m.modifiedAtSource,
                                        JobId = m.jobId,
                                        JobItemId = m.jobItemId,
                                        JobItemErrorId = null,
                                        ContentType = m.contentType,
                                        ContentRoutingOption = "",
                                        TargetFolderUrl = m.targetFolderUrl,
                                        FieldMetaDataType = m.fieldMetaDataType,
                                        TargetFileLeafName = m.targetFileLeafName,
                                        TargetLibraryName = m.targetLibraryName,
                                        TargetStatus = "",
                                        TargetItemUniqueId = m.targetItemUniqueId,
                                        TargetModifiedAt = m.targetModifiedAt,
                                        TempValue = m.value,
                                        TempFieldMetaDataType = m.fieldMetaDataType,
                                        ContentMigrationType = "",
                                        ListImageUrl = ""
                                    }), 3, indicator != null ? this.indicator.ExportProgressPercentage : (Action<string>)(null), cts, null, false);
                                }

                                #endregion Create_MetadataDetails_Sheet



                            }
                        }
                    }
                }
            }



            // Called once after both passes with the summary sheet title first and the details
            // title second; it runs even when no group was written.
            this.CompareHyperlinks("List Content Metadata", "List Content Metadata Details");
            return sheetId;
        }
    }
}
