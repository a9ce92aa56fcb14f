/*
 * Builds a workbook that compares list content between a source and a target, with one group of
 * sheets per content-metadata id. GenerateContentComparisonReport loads the stored source and
 * target metadata and walks the distinct ids found on the source side. For each id it matches a
 * selected source and target view model and writes a view-model sheet, an item comparison sheet
 * and, when mappings exist, a remapping sheet through FileProcessingUtils. One sheetId counter is
 * passed by reference through every write and into the item loaders, so the order of calls fixes
 * the sheet numbering. Dispose and the error path both release Excel handles through the same
 * utility.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Threading.Tasks;
using System.Threading;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;


namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        #region GenerateContentComparisonReport
        /// <summary>
        /// Always returns 0, whether sheets were written, nothing matched, or an exception was
        /// caught. The caller's source view model objects are changed in place: their MappingsCount
        /// is set and their name can be changed.
        /// </summary>
        public async Task<int> GenerateContentComparisonReport(
            string filePath, 
            List<CompareListContentMetadataViewModel> sourceViewmodel,
            List<CompareListContentMetadataViewModel> targetViewmodel, 
            CancellationToken cts, 
            Action<string> Export_Tracelog, 
            Action<string> Overall_Tracelog, 
            Action<string> Progress_Tracelog, 
            Action<string> InitialProgress_Tracelog)
        {
            // The counter starts at 0 and is passed by ref through every sheet-writing call, so
            // each call sees the value the previous one left behind.
            int sheetId = 0;
            DataSet compareResultDataSet = new DataSet();
            List<CompareSourceListCotentMetadata> sourceContentMetadata = await CompareUtils.GetCompareSourceListContentMetadata();
            List<CompareListContentMetadataViewModel> sourceContentMetadataViewModel = new List<CompareListContentMetadataViewModel>();
            List<CompareTargetListContentMetadata> targetContentMetadata = await CompareUtils.GetCompareTargetListContentMetadata();

            // This check sits before the try block, so a cancellation here reaches the caller. A
            // cancellation raised inside the loop would instead be caught by the handler below.
            cts.ThrowIfCancellationRequested();

            try
            {
                // Only ids present in the source metadata are visited. A target-only id never
                // produces sheets here.
                foreach (var listContentMetadataUniqueId in sourceContentMetadata.Select(m => m.ListContentMetadataUniqueId).Distinct().ToList())
                {
                    // The list URL may match any source metadata entry with this id. With no
                    // matching entry the source view model is null.
                    var currentSourceViewModel = sourceViewmodel.FirstOrDefault(m => m.ListContentMetadataName == listContentMetadataUniqueId && sourceContentMetadata.Where(n => n.ListContentMetadataUniqueId == listContentMetadataUniqueId).Select(o => o.SourceListUrl).Contains(m.ListUrl));
                    // The same rule applies on the target side. An id with no target metadata
                    // entry gives a null target view model, even when the source list was found.
                    var currentTargetViewModel = targetViewmodel.FirstOrDefault(m => m.ListContentMetadataName == listContentMetadataUniqueId && targetContentMetadata.Where(n => n.ListContentMetadataUniqueId == listContentMetadataUniqueId).Select(o => o.TargetListUrl).Contains(m.ListUrl));

                    // The source block runs only when the source is selected and a target match
                    // also exists.
                    if (currentSourceViewModel != null)
                    {
                        if (currentSourceViewModel.Select == true)
                        {
                            if (currentTargetViewModel != null)
                            {
                                DataSet remappingDataSet = new DataSet();

                                // This counts the source metadata rows that share the id. For
                                // example, three rows for "Docs" give a count of 3 and later a
                                // "Docs-Remapping" sheet.
                                var remappingCount = sourceContentMetadata.Where(m => m.ListContentMetadataUniqueId == listContentMetadataUniqueId).ToList().Count;
                                currentSourceViewModel.MappingsCount = remappingCount;

                                if (remappingCount == 0)
                                {
                                    // The suffix is written onto the view model object itself, and
                                    // that name becomes the comparison sheet name passed at the
                                    // next call.
                                    currentSourceViewModel.ListContentMetadataName = currentSourceViewModel.ListContentMetadataName + "-Non-Remapping";
                                }

                                FileProcessingUtils.GenerateExcelSheet(filePath, currentSourceViewModel.ToDataSet(), listContentMetadataUniqueId, ref sheetId);

                                // Arguments are evaluated left to right, so LoadSourceListItems
                                // receives sheetId as updated by the sheet written just above,
                                // before the ref passes it on.
                                await FileProcessingUtils.GenerateContentComparisonSpreadsheet(filePath, LoadSourceListItems(listContentMetadataUniqueId, currentSourceViewModel.ListUrl,sheetId), currentSourceViewModel.ListContentMetadataName, currentSourceViewModel.GetDisplayFieldNames(currentSourceViewModel.ListUrl, ""), ref sheetId, cts, Export_Tracelog, Overall_Tracelog, Progress_Tracelog, InitialProgress_Tracelog);

                                if (remappingCount > 0)
                                {
                                    FileProcessingUtils.GenerateExcelSheet(filePath, sourceContentMetadata.Where(m => m.ListContentMetadataUniqueId == listContentMetadataUniqueId).ToList().ToDataSet(), listContentMetadataUniqueId + "-Remapping", ref sheetId);
                                }
                            }
                        }
                    }

                    // The target block runs whether or not a source match was found. This is why
                    // the code below branches on currentSourceViewModel being null.
                    if (currentTargetViewModel != null)
                    {
                        if (currentTargetViewModel.Select == true)
                        {
                            CompareListContentMetadataViewModel targetView = new CompareListContentMetadataViewModel();
                            // The instance created on the line above is discarded. All edits in
                            // the loop go to the object that Clone returns.
                            targetView = currentTargetViewModel.Clone();

                            List<CompareTargetListContentMetadata> contentMetadata = targetContentMetadata.Where(m => m.ListContentMetadataUniqueId == listContentMetadataUniqueId).ToList();

                            // When Exports is false, the stored mappings are replaced by one entry
                            // built from the view model's own list and web URLs, so the loop below
                            // runs exactly once.
                            if (targetView.Exports == false)
                            {
                                contentMetadata.Clear();
                                contentMetadata.Add(new CompareTargetListContentMetadata
                                {
                                    ListContentMetadataUniqueId = listContentMetadataUniqueId,
                                    ListContentMetaDataName = listContentMetadataUniqueId,
                                    TargetListUrl = targetView.ListUrl,
                                    TargetListWeburl = targetView.WebUrl,
                                });
                            }

                            if (contentMetadata != null)
                            {
                                targetView.MappingsCount = contentMetadata.Count;

                                // With no mappings, MappingsCount is still reported as 1, but the
                                // loop below then runs zero times and no target sheets are
                                // written.
                                if (contentMetadata.Count == 0)
                                {
                                    if (currentSourceViewModel == null)
                                    {
                                        targetView.ListContentMetadataName = targetView.ListContentMetadataName + "-Non-Remapping";
                                    }

                                    targetView.MappingsCount = 1;
                                }

                                for (int i = 0; i < contentMetadata.Count; i++)
                                {
                                    // These values are read from targetView at the start of each
                                    // pass, so from the second mapping onward they hold what the
                                    // previous pass wrote.
                                    string tgTargetListName = targetView.TargetListName;
                                    string tgTargetListUrl = targetView.TargetListUrl;
                                    string processingListContentMetadataUrl = contentMetadata[i].ProcessingListContentMetadataUrl;

                                    // Delta with a source match keeps the second ';' segment and
                                    // otherwise the first. For example, "A;B" gives "B" on the
                                    // delta path and "A" on the non-delta path. Delta without a
                                    // source match keeps the full values.
                                    if (targetView.Delta)
                                    {
                                        if (currentSourceViewModel == null)
                                        {
                                            targetView.TargetListName = tgTargetListName;
                                            targetView.TargetListUrl = tgTargetListUrl;
                                            targetView.TargetWebUrl = contentMetadata[i].TargetListWeburl;
                                            targetView.ProcessingListContentMetadataUrl = processingListContentMetadataUrl;
                                            compareResultDataSet = targetView.ToDataSet();
                                        }
                                        else
                                        {
                                            targetView.TargetListName = tgTargetListName.Split(';')[1];
                                            targetView.TargetListUrl = tgTargetListUrl.Split(';')[1];
                                            targetView.ProcessingListContentMetadataUrl = processingListContentMetadataUrl.Split(';')[1];
                                            targetView.TargetWebUrl = contentMetadata[i].TargetListWeburl;
                                            compareResultDataSet = targetView.ToDataSet();
                                        }
                                    }
                                    else
                                    {
                                        targetView.TargetListName = tgTargetListName.Split(';')[0];
                                        targetView.TargetListUrl = tgTargetListUrl.Split(';')[0];
                                        targetView.TargetWebUrl = contentMetadata[i].TargetListWeburl;
                                        targetView.ProcessingListContentMetadataUrl = processingListContentMetadataUrl.Split(';')[0];
                                        // Only the non-delta path sets the Source and Target
                                        // flags. That choice decides which URL is used to load
                                        // items further down.
                                        targetView.Source = false;
                                        targetView.Target = true;
                                        compareResultDataSet = targetView.ToDataSet();
                                    }

                                    // The view-model sheet and the remapping sheet are written
                                    // once per mapping. With two mappings, each id gets two copies
                                    // of both sheets.
                                    FileProcessingUtils.GenerateExcelSheet(filePath, targetView.ToDataSet(), listContentMetadataUniqueId, ref sheetId);
                                    
                                    // Inside the loop the count is at least 1, so the remapping
                                    // sheet is written on every pass.
                                    if (contentMetadata.Count > 0)
                                    {
                                        FileProcessingUtils.GenerateExcelSheet(filePath, contentMetadata.ToList().ToDataSet(), listContentMetadataUniqueId + "-Remapping", ref sheetId);
                                    }

                                    DataTable targetItemData;

                                    // A view still flagged as Source loads items from its ListUrl.
                                    // Otherwise items come from the first ';' segment of
                                    // TargetListUrl.
                                    if (targetView.Source == true)
                                    {
                                        targetItemData = LoadTargetListItems(listContentMetadataUniqueId, targetView.ListUrl, sheetId);
                                    }
                                    else
                                    {
                                        targetItemData = LoadTargetListItems(listContentMetadataUniqueId, targetView.TargetListUrl.Split(';')[0], sheetId);
                                    }

                                    compareResultDataSet = targetView.ToDataSet();

                                    // The display field names depend on the target list name
                                    // rewritten in this pass, so they follow the segment that was
                                    // chosen above.
                                    await FileProcessingUtils.GenerateContentComparisonSpreadsheet(filePath, targetItemData, targetView.ListContentMetadataName, targetView.GetDisplayFieldNames(targetView.ListUrl, targetView.TargetListName), ref sheetId, cts, Export_Tracelog, Overall_Tracelog, Progress_Tracelog, InitialProgress_Tracelog);
                                    
                                    sourceContentMetadataViewModel.Add(targetView);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception from the loop ends the report early. Sheets already written stay
                // in the file, handles are released, and the method still returns 0.
                FileProcessingUtils.ReleaseExcelHandles();
            }

            return 0;
        }
        #endregion

        #region Dispose
        public void Dispose()
        {
            // The same handle release as the error path, so disposing after a failed report
            // repeats that call.
            FileProcessingUtils.ReleaseExcelHandles();
        }
        #endregion
    }
}
