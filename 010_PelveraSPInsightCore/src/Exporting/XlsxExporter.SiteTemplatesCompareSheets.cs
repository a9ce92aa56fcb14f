/*
 * Builds a site template comparison from the database and writes it to two workbook sheets, a
 * summary sheet and a details sheet, then links the two. Each source template adds a source row
 * followed by rows for its matched targets, and each target with no source adds a target-only row.
 * The rows are grouped by server-relative URL and template name, and each group becomes one
 * side-by-side pair; when a group has only a target, a blank left cell is added before it. On each
 * sheet the first pair goes through UpdateCompareDifferentSheet and every later pair through
 * UpdateCompareSameSheet, and the summary is written before sheetId moves on to the details sheet.
 */
namespace Pelvera.SPInsight.Core.Exporting
{
    using System;
    using System.Collections.Generic;
    using System.Data.Entity;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using Pelvera.SPInsight.Core.Compare.DataModels;
    using Pelvera.SPInsight.Core.Compare.ViewModels;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.SPInsight.Core.Models.ViewModels;

    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Writes the summary to sheetId and the details to sheetId + 1, and returns sheetId + 1.
        /// For example, a call with 4 fills sheets 4 and 5 and returns 5. Both grouping loops read
        /// the same in-memory list, compareSiteTemplate, which is built before either loop starts.
        /// </summary>
        public async Task<int> ExportComparisonSiteTemplate(int sheetId, CancellationTokenSource cts)
        {
            // The one context serves the two loading queries and the per-group AllSiteTemplates
            // queries in the details loop, so every awaited query has to finish inside this block
            // before the context is disposed.
            using (SharePointContext context = new SharePointContext(connectionString))
            {
                var sourceSiteTemplates = new List<CompareSourceSiteTemplate>();
                // The rows are only read, never saved, so they are loaded without change tracking,
                // and the empty list made on the line above is replaced.
                sourceSiteTemplates = await context.SourceSiteTemplates.AsNoTracking().ToListAsync();
                var compareSiteTemplate = new List<CompareSiteTemplateViewModel>();
                foreach (var sourceSiteTemplate in sourceSiteTemplates)
                {
                    var source = new CompareSiteTemplateViewModel();
                    source.SiteId = sourceSiteTemplate.SiteId;
                    source.ServerRelativeUrl = sourceSiteTemplate.ServerRelativeUrl;
                    source.SiteTemplateId = sourceSiteTemplate.SiteTemplateId;
                    source.SiteTemplateUniqueId = sourceSiteTemplate.SiteTemplateUniqueId;
                    source.SiteTemplateName = sourceSiteTemplate.SiteTemplateName;
                    source.Url = sourceSiteTemplate.Url;
                    source.JobId = sourceSiteTemplate.jobId;
                    // IsSource marks the left-hand side. The grouping steps below look at the
                    // distinct IsSource values of a group to decide whether it has a source at
                    // all. Source rows carry no Flag or Difference.
                    source.IsSource = true;
                    compareSiteTemplate.Add(source);

                    // Matched targets are added right after their source. So when a source and its
                    // target share a URL and a name, the source row comes first in the list, and
                    // the summary step reads the target's Difference at index 1.
                    if (sourceSiteTemplate.TargetedSiteTemplates != null)
                    {
                        foreach (var targetSiteTemplate in sourceSiteTemplate.TargetedSiteTemplates.ToList())
                        {
                            var source1 = new CompareSiteTemplateViewModel();
                            source1.SiteId = targetSiteTemplate.SiteId;
                            source1.ServerRelativeUrl = targetSiteTemplate.ServerRelativeUrl;
                            source1.SiteTemplateId = targetSiteTemplate.SiteTemplateId;
                            source1.SiteTemplateUniqueId = targetSiteTemplate.SiteTemplateUniqueId;
                            source1.SiteTemplateName = targetSiteTemplate.SiteTemplateName;
                            source1.Url = targetSiteTemplate.Url;
                            source1.Flag = targetSiteTemplate.Flag;
                            source1.Difference = targetSiteTemplate.Difference;
                            source1.IsSource = false;
                            compareSiteTemplate.Add(source1);
                        }
                    }
                }

                var targetSiteTemplates = new List<CompareTargetSiteTemplate>();
                // Only targets with no source are loaded here. Matched targets already entered the
                // list through their source's TargetedSiteTemplates, and without this filter they
                // would appear twice.
                targetSiteTemplates = await context.TargetSiteTemplates.AsNoTracking().Where(m => m.SourceSiteTemplate == null).ToListAsync();
                foreach (var targetSiteTemplate in targetSiteTemplates)
                {
                    var source = new CompareSiteTemplateViewModel();
                    source.SiteId = targetSiteTemplate.SiteId;
                    source.ServerRelativeUrl = targetSiteTemplate.ServerRelativeUrl;
                    source.SiteTemplateId = targetSiteTemplate.SiteTemplateId;
                    source.SiteTemplateUniqueId = targetSiteTemplate.SiteTemplateUniqueId;
                    source.SiteTemplateName = targetSiteTemplate.SiteTemplateName;
                    source.Url = targetSiteTemplate.Url;
                    source.Flag = targetSiteTemplate.Flag;
                    source.Difference = targetSiteTemplate.Difference;
                    source.IsSource = false;
                    compareSiteTemplate.Add(source);
                }

                var templateName = new List<string>();
                // The distinct URLs can include null, and both loops skip it.
                var urlList = compareSiteTemplate.Select(x => x.ServerRelativeUrl).Distinct().ToList();
                // There is one flag per sheet. They are kept apart because a group can be written
                // to the summary and still be skipped on the details sheet when AllSiteTemplates
                // has no match for it.
                bool summaryCreated = false;
                bool detailsCreated = false;
                foreach (var url1 in urlList)
                {
                    if (url1 != null)
                    {
                        // Each distinct name under this URL becomes one output pair. Null and
                        // empty names are skipped.
                        templateName = compareSiteTemplate.Where(x => x.ServerRelativeUrl == url1).Select(x => x.SiteTemplateName).Distinct().ToList();
                        foreach (var sitetemplateName in templateName)
                        {
                            if (sitetemplateName != null && sitetemplateName != string.Empty)
                            {
                                // Holds the single status word for this pair, which is passed to
                                // the sheet writer along with the rows.
                                var same = new List<string>();
                                // These lookups match on both template name and url1, so only
                                // rows of this site are counted.
                                var selectSiteTemplateName = compareSiteTemplate.Where(inner => inner.SiteTemplateName == sitetemplateName && inner.ServerRelativeUrl == url1).Select(inner => inner.IsSource).Distinct().ToList();
                                // The Difference values and the full rows come from the same
                                // filter over the same list, in the same order, so index 1 in each
                                // refers to the same row.
                                var compareSiteTemplates = compareSiteTemplate.ToList().Where(inner => inner.SiteTemplateName == sitetemplateName && inner.ServerRelativeUrl == url1).AsEnumerable().Select(inner => inner.Difference).ToList();
                                var compareSiteTemplates1 = compareSiteTemplate.ToList().Where(inner => inner.SiteTemplateName == sitetemplateName && inner.ServerRelativeUrl == url1).AsEnumerable().ToList();
                                // The count is at least one here, because the name was taken from
                                // these same rows.
                                var compareSiteTemplateViewModel = compareSiteTemplates1.Select(inner => new AssetViewModel { TypeName = "Site Template", Site = inner.Url, URL = inner.ServerRelativeUrl, Name = inner.SiteTemplateName }).ToList();
                                if (compareSiteTemplateViewModel.Count > 0)
                                {
                                    var property = new List<AssetViewModel>();
                                    var emptySiteTemplate = new AssetViewModel();

                                    // Source Target status.
                                    if (selectSiteTemplateName.Count <= 1)
                                    {
                                        // A group whose only IsSource value is false has no
                                        // source. A blank AssetViewModel is put first so the
                                        // target sits in the second, target, position, and only
                                        // the first target row is kept. For example, a template
                                        // found only on the target gives [blank, target]. Index 0
                                        // is valid because the group is not empty.
                                        if (!selectSiteTemplateName[0] == true)
                                        {
                                            property.Add(emptySiteTemplate);
                                            property.Add(compareSiteTemplateViewModel[0]);
                                            compareSiteTemplateViewModel = property;
                                        }
                                    }

                                    // The status is taken from the unpadded Difference list. A
                                    // group with a single row, whether source-only or target-only,
                                    // gets "Details". A source with one target gives two entries,
                                    // and the target's Difference is at index 1.
                                    if (compareSiteTemplates.Count > 1)
                                    {
                                        if (compareSiteTemplates[1] != null)
                                        {
                                            // A non-null Difference is split on commas. For
                                            // example, "Title,Description" gives 2 parts and the
                                            // pair is marked "Different". A null Difference gives
                                            // "Same".
                                            var toArray = compareSiteTemplates[1].Split(',').ToArray();
                                            var count = toArray.Count();
                                            if (count > 0)
                                            {
                                                same.Add("Different");
                                            }
                                            else
                                            {
                                                same.Add("Same");
                                            }
                                        }
                                        else
                                        {
                                            same.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        same.Add("Details");
                                    }

                                    // Only the first template written goes through
                                    // UpdateCompareDifferentSheet. Every later pair goes through
                                    // UpdateCompareSameSheet on the same sheet id.
                                    if (!summaryCreated)
                                    {
                                        summaryCreated = true;
                                        this.UpdateCompareDifferentSheet("Site Templates", sheetId, compareSiteTemplateViewModel, XlsxExporter.SheetType.CompareDifferent, this.indicator != null ? this.SiteTemplateDifferentProgress : (Action<string>)null, cts, same, true);
                                    }
                                    else
                                    {
                                        this.UpdateCompareSameSheet("Site Templates", sheetId, compareSiteTemplateViewModel, 1, this.indicator != null ? this.SiteTemplateSameProgress : (Action<string>)null, cts, same, true);
                                    }
                                }
                            }
                        }
                    }
                }

                // The details go to the next sheet, and this id is also the value returned at the
                // end.
                sheetId++;

                foreach (var serverRelativeUrl in urlList)
                {
                    if (serverRelativeUrl != null)
                    {
                        templateName = compareSiteTemplate.Where(x => x.ServerRelativeUrl == serverRelativeUrl).Select(x => x.SiteTemplateName).Distinct().ToList();
                        foreach (var siteTemplateName in templateName)
                        {
                            if (siteTemplateName != string.Empty && siteTemplateName != null)
                            {
                                // As in the summary loop, this lookup matches both name and URL,
                                // so details come only from rows of this site.
                                var contentTypeUniqueId = compareSiteTemplate.Where(x => x.SiteTemplateName == siteTemplateName && x.ServerRelativeUrl == serverRelativeUrl).Select(x => x.SiteTemplateUniqueId).Distinct().ToList();
                                // Runs one query per group to fetch the full template records
                                // whose uniqueId matches any unique id in the group. If nothing
                                // matches, the list is empty and the group is left off the details
                                // sheet.
                                var contentTypeIds = await context.AllSiteTemplates.AsNoTracking().Where(m => contentTypeUniqueId.Contains(m.uniqueId)).ToListAsync();
                                if (contentTypeIds.Count > 0)
                                {
                                    var addedColumnRight = new List<AllSiteTemplate>();
                                    var emptyFieldRight = new AllSiteTemplate();

                                    var sourceSourceStatus = compareSiteTemplate.Where(x => x.SiteTemplateName == siteTemplateName && x.ServerRelativeUrl == serverRelativeUrl).Select(x => x.IsSource).Distinct().ToList();

                                    // Source Target status.
                                    if (sourceSourceStatus.Count <= 1)
                                    {
                                        // Uses the same padding as the summary: a target-only
                                        // group gets a blank AllSiteTemplate first, followed only
                                        // by the first record the query returned. Index 0 is valid
                                        // because the group's rows exist.
                                        if (!sourceSourceStatus[0] == true)
                                        {
                                            addedColumnRight.Add(emptyFieldRight);
                                            addedColumnRight.Add(contentTypeIds[0]);
                                            contentTypeIds = addedColumnRight;
                                        }
                                    }

                                    if (!detailsCreated)
                                    {
                                        detailsCreated = true;
                                        // Unlike the summary, no status list is passed and the
                                        // last argument is false, so the details rows carry no
                                        // Same or Different word.
                                        this.UpdateCompareDifferentSheet("Site Template Details", sheetId, contentTypeIds.Select(x => x.ToAllSiteTemplateViewModel()), XlsxExporter.SheetType.CompareDifferent, this.indicator != null ? this.SiteTemplateDetailsDifferentProgress : (Action<string>)null, cts, null, false);
                                    }
                                    else
                                    {
                                        this.UpdateCompareSameSheet("Site Template Details", sheetId, contentTypeIds.Select(x => x.ToAllSiteTemplateViewModel()), 3, this.indicator != null ? this.SiteTemplateDetailsSameProgress : (Action<string>)null, cts, null, false);
                                    }
                                }
                            }
                        }
                    }
                }

                // Runs only after both sheets are filled. The two names must match the sheet names
                // passed to the writers above.
                this.CompareHyperlinks("Site Templates", "Site Template Details");
                return sheetId;
            }
        }
    }
}
