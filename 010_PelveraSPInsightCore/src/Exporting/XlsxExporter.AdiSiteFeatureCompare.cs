/*
 * Builds one worksheet per site feature name, comparing web-scoped features between a source and a
 * target SharePoint site. It loads both feature sets, adds target-only feature names to the shared
 * compare state's FeatureOnlyList, and removes duplicate source entries by URL and name. It then
 * writes sheets in two passes: first for every source feature name, then for every name in
 * FeatureOnlyList. The sheet id returned by each AddSheet call is passed to the next, and the last
 * one is returned to the caller.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter: IDisposable
    {

        private async Task<int> ExportToExcelFileForAdiSiteFeatureCompareAsync(int sheetId,
           SharePointContext sharepointContext,
           CancellationToken cts)
        {
            var sourceSiteFeatures = await new SiteFeatureCompareProvider(_context).GetSourceWebScopedFeaturesAsync(sharepointContext, cts);
            // Each view model starts from one source feature, so merged entries cover only source
            // sites and names.
            var mergedSiteFeatures = new List<CompareSiteFeatureViewModel>(sourceSiteFeatures.Select(m => new CompareSiteFeatureViewModel(m)));
            // This is the same list instance held in the shared compare state, so the additions
            // made below persist beyond this call.
            var sourceFeatureOnlyList = _context.CompareData.AdiSiteFeatureCompare.FeatureOnlyList;

            var targetSiteFeatures = await new SiteFeatureCompareProvider(_context).GetTargetWebScopedFeaturesAsync(sharepointContext, cts);
            mergedSiteFeatures.ForEach(m =>
            {
                // Target flags are looked up by URL and feature name; when the target has no
                // match, all three flags become null.
                var targetSiteFeature = targetSiteFeatures.FindItemByUrlAndName(m.ServerRelativeUrl, m.SiteFeatureName);
                m.IsFeatureActive = targetSiteFeature?.IsFeatureActive;
                m.IsOnlyFeatureAvailable = targetSiteFeature?.IsOnlyFeatureAvailable;
                m.IsApproved = targetSiteFeature?.IsApproved;
            });

            // For example, with source names {A, B}, an existing FeatureOnlyList of {C} and target
            // names {A, C, D}, only D is new and is appended, so the list becomes {C, D}.
            var allNewFeatures = targetSiteFeatures.Select(f => f.SiteFeatureName).Distinct().ToList();
            var onlyFeatureNames = sourceSiteFeatures.Select(f => f.SiteFeatureName).Distinct().ToList();
            // ToList takes a snapshot here, so appending to FeatureOnlyList below does not change
            // the names compared against.
            var allSrcFeatures = onlyFeatureNames.Concat(sourceFeatureOnlyList).ToList();
            var newFeatures = allNewFeatures.Where(x => !allSrcFeatures.Contains(x)).ToList();

            foreach (var sfeature in newFeatures)
            {
                _context.CompareData.AdiSiteFeatureCompare.FeatureOnlyList.Add(sfeature);
            }

            // Distinct and sorted, so the first pass writes one sheet per source feature name in
            // alphabetical order.
            var mergedSiteFeatureNames = new List<string>(mergedSiteFeatures.Select(m => m.SiteFeatureName)).Distinct().OrderBy(m => m);
            // Holds one flag per merged entry, in the same order, marking whether an earlier entry
            // already had that URL and name.
            var isDuplicateList = new List<bool>();
            var mergedSiteFeatures1 = new List<CompareSiteFeatureViewModel>();
            foreach (var m in mergedSiteFeatures)
            {
                // Linear scan keeps only the first occurrence of each URL and name pair.
                if (mergedSiteFeatures1.Any(x => x.SiteFeatureName == m.SiteFeatureName && x.ServerRelativeUrl == m.ServerRelativeUrl))
                {
                    isDuplicateList.Add(true);
                }
                else
                {
                    isDuplicateList.Add(false);
                    mergedSiteFeatures1.Add(m);
                }

            }

            foreach (var featureName in mergedSiteFeatureNames)
            {
                // Rows for this sheet come from the de-duplicated merged list, so each site
                // appears at most once per feature.
                var srcContentTypeResourceData = (mergedSiteFeatures1.Where(m => m.SiteFeatureName == featureName)).ToList();

                var column = 0;
                column = 0;
                var rowData = new List<SiteFeature>();

                // CheckColumnAndHeader receives the sheet id from before AddSheet, and column is
                // then advanced past the first cell.
                CheckColumnAndHeader(ref column, sheetId);
                // AddSheet returns the next sheet id, which the later sheets and the return value
                // use.
                sheetId = AddSheet(SheetName.SiteFeature, featureName, sheetId);
                column++;

                // The list has one entry per merged feature, so it is logged once per sheet
                // whenever the source returned any features.
                if (isDuplicateList.Any())
                {
                    sharepointContext.Logger.LogText(isDuplicateList);
                }
                srcContentTypeResourceData.ForEach(m =>
                    {
                        // Both sides are looked up again here, so a site missing on one side gets
                        // null in that side's three columns.
                        var foundTargetDatum = targetSiteFeatures.FindItemByUrlAndName(m.ServerRelativeUrl, m.SiteFeatureName);
                        var foundSourceDatum = sourceSiteFeatures.FindItemByUrlAndName(m.ServerRelativeUrl, m.SiteFeatureName);

                        rowData.Add(
                            new SiteFeature
                            {
                                SiteFeatureName = m.SiteFeatureName,
                                Site = m.ServerRelativeUrl,
                                IsFeatureActive_source = foundSourceDatum?.IsFeatureActive ?? null,
                                IsFeatureActive_target = foundTargetDatum?.IsFeatureActive ?? null,
                                IsOnlyFeatureAvailable_source = foundSourceDatum?.IsOnlyFeatureAvailable ?? null,
                                IsOnlyFeatureAvailable_target = foundTargetDatum?.IsOnlyFeatureAvailable ?? null,
                                IsApproved_source = foundSourceDatum?.IsApproved ?? null,
                                IsApproved_target = foundTargetDatum?.IsApproved ?? null
                            });
                    });

                // Writes the collected rows to the sheet just added, starting at the advanced
                // column.
                SetData(ref column, rowData);
            }

            // Includes names that were already in the list before this call, as well as the
            // target-only names added above.
            var remainingSrcFeatureNames = _context.CompareData.AdiSiteFeatureCompare.FeatureOnlyList.Distinct().OrderBy(m => m);
            foreach (var featureName in remainingSrcFeatureNames)
            {
                // Rows here come from source features plus target features at sites the source lacks.
                var srcContentTypeResourceData = (sourceSiteFeatures.Where(m => m.SiteFeatureName == featureName))
                    .Concat(targetSiteFeatures.Where(m => m.SiteFeatureName == featureName
                        && sourceSiteFeatures.FindItemByUrlAndName(m.ServerRelativeUrl, m.SiteFeatureName) == null)).ToList();

                var column = 0;
                column = 0;
                var rowData = new List<SiteFeature>();

                CheckColumnAndHeader(ref column, sheetId);
                sheetId = AddSheet(SheetName.SiteFeature, featureName, sheetId);
                column++;

                srcContentTypeResourceData.ForEach(m =>
                {
                    // A row taken from the target has no source match, so its source columns stay
                    // null.
                    var foundSourceDatum = sourceSiteFeatures.FindItemByUrlAndName(m.ServerRelativeUrl, m.SiteFeatureName);
                    var foundTargetDatum = targetSiteFeatures.FindItemByUrlAndName(m.ServerRelativeUrl, m.SiteFeatureName);

                    rowData.Add(
                        new SiteFeature
                        {
                            SiteFeatureName = m.SiteFeatureName,
                            Site = m.ServerRelativeUrl,
                            IsFeatureActive_source = foundSourceDatum?.IsFeatureActive ?? null,
                            IsFeatureActive_target = foundTargetDatum?.IsFeatureActive ?? null,
                            IsOnlyFeatureAvailable_source = foundSourceDatum?.IsOnlyFeatureAvailable ?? null,
                            IsOnlyFeatureAvailable_target = foundTargetDatum?.IsOnlyFeatureAvailable ?? null,
                            IsApproved_source = foundSourceDatum?.IsApproved ?? null,
                            IsApproved_target = foundTargetDatum?.IsApproved ?? null,
                        });
                });

                SetData(ref column, rowData);
            }

            // The last id handed out lets the caller continue numbering sheets after these.
            return sheetId;
        }
    }
}
