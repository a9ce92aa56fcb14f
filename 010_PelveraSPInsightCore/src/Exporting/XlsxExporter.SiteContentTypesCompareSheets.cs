/*
 * Builds a two-sheet Excel comparison of site content types from the compare tables in the
 * database. Source content types are flattened into view-model rows, each followed by its matched
 * target rows, and target rows with no source are appended after them. The rows are grouped by
 * server-relative URL and content type name. Each group is written to a summary sheet at the given
 * sheet id. The full content type records for the same groups are then loaded and written to a
 * details sheet at the next id, and CompareHyperlinks links the two sheets once both passes are
 * done.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Windows.Forms;
using Pelvera.SharePoint.Remoting;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Writes the summary sheet at sheetId and the details sheet at sheetId + 1, and returns
        /// the details sheet id. The cancellation source is handed on to every sheet-writing call.
        /// </summary>
        public async Task<int> ExportCompareSiteContentTypes(int sheetId, CancellationTokenSource cts)
        {
            // The context is disposed only at the end of the method, after the per-group detail
            // queries in the second pass have run against it.
            using (var db = new SharePointContext(connectionString))
            {
                List<Compare.DataModels.CompareSourceSiteContentType> sourceSiteContentTypes = new List<Compare.DataModels.CompareSourceSiteContentType>();
                // Loaded without change tracking, since the rows are only read and copied into
                // view models.
                sourceSiteContentTypes = await db.SourceSiteContentTypes.AsNoTracking().ToListAsync();
                List<CompareSiteContentTypeViewModel> compareSiteContentTypes = new List<CompareSiteContentTypeViewModel>();
                // Each source row is added before its targets, so a group's rows keep the order
                // source first, then matched targets.
                foreach (var item in sourceSiteContentTypes)
                {
                    var compareSiteContentType = new CompareSiteContentTypeViewModel();
                    compareSiteContentType.SiteId = item.SiteId;
                    compareSiteContentType.ServerRelativeUrl = item.ServerRelativeUrl;
                    compareSiteContentType.SiteContentTypeId = item.SiteContentTypeId;
                    compareSiteContentType.SiteContentTypeUniqueId = item.SiteContentTypeUniqueId;
                    compareSiteContentType.SiteContentTypeName = item.SiteContentTypeName;
                    compareSiteContentType.Url = item.Url;
                    compareSiteContentType.JobId = item.jobId;
                    // Source rows copy no Flag or Difference, so any flag text in a group comes
                    // from target rows only.
                    compareSiteContentType.IsSource = true;
                    compareSiteContentTypes.Add(compareSiteContentType);
                    // A null target collection is skipped, so a source with no matches adds just
                    // its own row.
                    if (item.TargetSiteContentTypes != null)
                    {
                        foreach (var targetSiteContentType in item.TargetSiteContentTypes.ToList())
                        {
                            var compareTargetSiteContentType = new CompareSiteContentTypeViewModel();
                            compareTargetSiteContentType.SiteId = targetSiteContentType.SiteId;
                            compareTargetSiteContentType.ServerRelativeUrl = targetSiteContentType.ServerRelativeUrl;
                            compareTargetSiteContentType.SiteContentTypeId = targetSiteContentType.SiteContentTypeId;
                            compareTargetSiteContentType.SiteContentTypeUniqueId = targetSiteContentType.SiteContentTypeUniqueId;
                            compareTargetSiteContentType.SiteContentTypeName = targetSiteContentType.SiteContentTypeName;
                            compareTargetSiteContentType.Url = targetSiteContentType.Url;
                            compareTargetSiteContentType.Flag = targetSiteContentType.Flag;
                            compareTargetSiteContentType.Difference = targetSiteContentType.Difference;
                            compareTargetSiteContentType.IsSource = false;
                            compareSiteContentTypes.Add(compareTargetSiteContentType);
                        }
                    }
                }
                List<Compare.DataModels.CompareTargetSiteContentType> targetSiteContentTypes = new List<Compare.DataModels.CompareTargetSiteContentType>();
                // Only targets with no source are loaded here, because matched targets were
                // already added under their source above; this keeps each target from appearing
                // twice.
                targetSiteContentTypes = await db.TargetSiteContentTypes.AsNoTracking().Where(m => m.SourceSiteContentType == null).ToListAsync();

                foreach (var item in targetSiteContentTypes)
                {
                    var compareTargetSiteContentType = new CompareSiteContentTypeViewModel();
                    compareTargetSiteContentType.SiteId = item.SiteId;
                    compareTargetSiteContentType.ServerRelativeUrl = item.ServerRelativeUrl;
                    compareTargetSiteContentType.SiteContentTypeId = item.SiteContentTypeId;
                    compareTargetSiteContentType.SiteContentTypeUniqueId = item.SiteContentTypeUniqueId;
                    compareTargetSiteContentType.SiteContentTypeName = item.SiteContentTypeName;
                    compareTargetSiteContentType.Url = item.Url;
                    compareTargetSiteContentType.Flag = item.Flag;
                    compareTargetSiteContentType.Difference = item.Difference;
                    compareTargetSiteContentType.IsSource = false;
                    compareSiteContentTypes.Add(compareTargetSiteContentType);
                }
                List<string> names = new List<string>();
                List<string> urls = new List<string>();
                // Every distinct URL is visited in both passes, in first-seen order, so the
                // summary and details sheets list groups in the same order.
                urls = compareSiteContentTypes.Select(x => x.ServerRelativeUrl).Distinct().ToList();
                // Set before the loop so that only the very first group across all URLs takes the
                // first-group path.
                bool isFirstSummaryGroup = true;
                foreach (var url in urls)
                {
                    List<string> lastNames = new List<string>();
                    // Rows whose URL is null are never written to either sheet.
                    if (url != null)
                    {
                        // Names are distinct within one URL, so the same name under two URLs forms
                        // two groups.
                        lastNames = compareSiteContentTypes.Where(x => x.ServerRelativeUrl == url).Select(x => x.SiteContentTypeName).Distinct().ToList();
                        foreach (var name in lastNames)
                        {
                            List<string> indicators = new List<string>();
                            List<bool> IsDifferentFlag = new List<bool>();
                            List<string> Flags = new List<string>();
                            // Null and empty names are skipped, so such rows appear in neither
                            // sheet.
                            if (name != null && name != "")
                            {
                                // This is computed for the current URL and name only.
                                IsDifferentFlag = compareSiteContentTypes.Where(x => x.SiteContentTypeName == name && x.ServerRelativeUrl == url).Select(x => x.IsDifferent).Distinct().ToList();
                                // Flags are also gathered for the current URL, in list order:
                                // source rows first, then their targets, then unmatched targets.
                                Flags = compareSiteContentTypes.ToList().Where(x => x.SiteContentTypeName == name && x.ServerRelativeUrl == url).AsEnumerable().Select(x => x.Flag).ToList();
                                // Like the flag lists above, the rows written are limited to the
                                // current URL and name.
                                List<SheetRows> lstRows = compareSiteContentTypes.ToList().Where(x => x.SiteContentTypeName == name && x.ServerRelativeUrl == url).AsEnumerable().ToList().Select(x => new SheetRows
                                {
                                    SiteContentTypeId = x.SiteContentTypeId,
                                    SiteContentTypeName = x.SiteContentTypeName,
                                    Url = x.Url,
                                    Flag = x.Flag,
                                    Difference = x.Difference,
                                    Indicator = !x.IsDifferent ? "Same" : "Different",
                                    IsSource = x.IsSource

                                }).ToList();
                                // When this holds, IsDifferentFlag has at least one value, so the
                                // index 0 used below is in range.
                                if (lstRows.Count > 0)
                                {
                                    List<SheetRows> lstTemp = new List<SheetRows>();
                                    SheetRows row = new SheetRows();
                                    // Distinct IsDifferent values of [false, false, false] reduce
                                    // to [false], so a group with no differences is cut down to a
                                    // blank SheetRows followed by its first row only; [false,
                                    // true] gives two values and keeps all rows.
                                    if (IsDifferentFlag.Count <= 1 && IsDifferentFlag[0] == false)
                                    {
                                        lstTemp.Add(row);
                                        lstTemp.Add(lstRows[0]);
                                        lstRows = lstTemp;
                                    }

                                    // A group with only one row gets the indicator "Details". With
                                    // more rows the second row decides, which is the first target
                                    // when a source row leads the group.
                                    if (Flags.Count > 1)
                                    {
                                        // A null flag on that second row gives the indicator
                                        // "Same".
                                        if (Flags[1] != null)
                                        {
                                            int innerLen = Flags[1].Split(',').ToArray().Count();
                                            if (innerLen > 0)
                                            {
                                                indicators.Add("Different");
                                            }
                                            else
                                            {
                                                indicators.Add("Same");
                                            }
                                        }
                                        else
                                        {
                                            indicators.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        indicators.Add("Details");
                                    }

                                    // The first group written goes through
                                    // UpdateCompareDifferentSheet with
                                    // SheetType.CompareBasic. Every later group is passed to
                                    // UpdateCompareSameSheet with the value 1 for the same sheet
                                    // id, so the first-group flag is cleared once that group is
                                    // written.
                                    if (isFirstSummaryGroup)
                                    {
                                        isFirstSummaryGroup = false;
                                        // Only the summary pass passes the indicators list; the
                                        // details pass passes null and false in these positions.
                                        // The finished callback is passed only when the indicator
                                        // field is set.
                                        UpdateCompareDifferentSheet("Site Content Types", sheetId, lstRows, SheetType.CompareBasic, indicator != null ? SiteContentTypeSheetFinished : null, cts, indicators, true, null);

                                    }
                                    else
                                    {
                                        // Each later group is handed the same sheetId as the
                                        // first, so every group lands on the one summary sheet.
                                        UpdateCompareSameSheet("Site Content Types", sheetId, lstRows, 1, indicator != null ? SiteContentTypeSheetFinished : null, cts, indicators, true, null);
                                    }
                                }
                            }
                        }
                    }
                }
                // The details sheet takes the id right after the summary sheet; this is also the
                // value returned.
                sheetId++;
                // Kept apart from the summary flag, so the first details group also takes the
                // first-group path even though the summary pass has already cleared its own flag.
                bool isFirstDetailsGroup = true;
                foreach (var url in urls)
                {
                    List<string> lastNames = new List<string>();
                    if (url != null)
                    {
                        lastNames = compareSiteContentTypes.Where(x => x.ServerRelativeUrl == url).Select(x => x.SiteContentTypeName).Distinct().ToList();

                        foreach (var name in lastNames)
                        {
                            List<bool> IsDifferentFlag = new List<bool>();
                            // Together with the empty check below, this skips the same names the
                            // summary pass skipped, so both sheets hold the same groups.
                            if (name != null)
                            {
                                if (name != "")
                                {

                                    IsDifferentFlag = compareSiteContentTypes.Where(x => x.SiteContentTypeName == name && x.ServerRelativeUrl == url).Select(x => x.IsDifferent).Distinct().ToList();
                                    List<int> contentTypeUniqueId = new List<int>();
                                    // A group can hold several unique ids, one per source or
                                    // target row, and the details are looked up by these ids.
                                    contentTypeUniqueId = compareSiteContentTypes.Where(x => x.SiteContentTypeName == name && x.ServerRelativeUrl == url).Select(x => x.SiteContentTypeUniqueId).Distinct().ToList();
                                    List<Pelvera.SPInsight.Core.Models.DataModels.SiteContentType> contentTypes = new List<SiteContentType>();
                                    // One database query runs per group, matching content types
                                    // whose uniqueId is in the group's id list. A group whose ids
                                    // match nothing writes no details rows.
                                    contentTypes = await db.SiteContentTypes.AsNoTracking().Where(m => contentTypeUniqueId.Contains(m.uniqueId)).ToListAsync();
                                    if (contentTypes.Count > 0)
                                    {
                                        List<SiteContentType> lstTemp = new List<SiteContentType>();
                                        SiteContentType contentTypeRow = new SiteContentType();
                                        // As in the summary pass, a group whose rows all have
                                        // IsDifferent false keeps a blank SiteContentType followed
                                        // by the first loaded record only.
                                        if (IsDifferentFlag.Count <= 1 && IsDifferentFlag[0] == false)
                                        {
                                            lstTemp.Add(contentTypeRow);
                                            lstTemp.Add(contentTypes[0]);
                                            contentTypes = lstTemp;

                                        }
                                        // As in the summary pass, the first group written goes
                                        // to UpdateCompareDifferentSheet and later groups go to
                                        // UpdateCompareSameSheet, here with the value 3.
                                        if (isFirstDetailsGroup)
                                        {
                                            isFirstDetailsGroup = false;
                                            // Each record is wrapped in a ContentTypeViewModel
                                            // before it is written, so the details sheet takes its
                                            // columns from that view model rather than from the
                                            // summary rows.
                                            UpdateCompareDifferentSheet("Site Content Types Details", sheetId, contentTypes.Select(m => new ContentTypeViewModel(m)), SheetType.CompareBasic, indicator != null ? SiteContentTypeFinished : null, cts, null, false, null);
                                        }
                                        else
                                        {
                                            // Later groups go to the same details sheetId with the
                                            // value 3, appending to the sheet the first group
                                            // created.
                                            UpdateCompareSameSheet("Site Content Types Details", sheetId, contentTypes.Select(m => new ContentTypeViewModel(m)), 3, indicator != null ? SiteContentTypeSheetFinished : null, cts, null, false, null);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                // Called only after both sheets are fully written, since it works with the two
                // sheets named here.
                CompareHyperlinks("Site Content Types", "Site Content Types Details");
                // Returns the details sheet id; the summary sheet keeps the id passed in.
                return sheetId;
            }
        }
    }
}
