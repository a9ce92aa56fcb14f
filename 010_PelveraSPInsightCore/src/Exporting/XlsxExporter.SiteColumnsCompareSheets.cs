/*
 * Builds two comparison worksheets for site columns, a "Site Columns" summary and a "Site Columns
 * Details" sheet, from the source and target site-column tables of the comparison database. Source
 * columns, their targeted columns and unmatched target columns are flattened into one list of view
 * models. That list is grouped by ServerRelativeUrl and then by SiteColumnName. Each group is
 * written first as summary rows with a flag and then as detail rows looked up from SiteColumns.
 * Both passes walk the groups in the same order before CompareHyperlinks links the two sheets.
 */
using DataTable = System.Data.DataTable;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using File = System.IO.File;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Writes the summary sheet at sheetId and the details sheet at sheetId + 1, then returns
        /// sheetId + 1. Within each sheet, the first group goes through UpdateCompareDifferentSheet
        /// and every later group goes through UpdateCompareSameSheet.
        /// </summary>
        public async Task<int> UpdateSiteColumnContents(int sheetId, CancellationTokenSource cts)
        {
            // One context serves the initial loads and every per-group SiteColumns query in the
            // second pass, and it is disposed only after the hyperlinks are added.
            using (var dbContext = new SharePointContext(this.connectionString))
            {
                // Loaded without change tracking, because the rows are only read and copied into
                // view models.
                List<CompareSourceSiteColumn> sourceSiteColumns = new List<CompareSourceSiteColumn>(await dbContext.SourceSiteColumns.AsNoTracking().ToListAsync());

                // Each source row is followed directly by its own targets. Filtering this list
                // later keeps that order, so within a group a source row comes before the targets
                // that belong to it.
                List<CompareSiteColumnViewModel> result = new List<CompareSiteColumnViewModel>();
                foreach (var item in sourceSiteColumns)
                {
                    CompareSiteColumnViewModel vm = new CompareSiteColumnViewModel();
                    vm.SiteId = item.SiteId;
                    vm.ServerRelativeUrl = item.ServerRelativeUrl;
                    vm.SiteColumnId = item.SiteColumnId;
                    vm.SiteColumnUniqueId = item.SiteColumnUniqueId;
                    vm.SiteColumnName = item.SiteColumnName;
                    vm.Url = item.Url;
                    vm.JobId = item.jobId;
                    // Source view models set JobId and IsSource but leave Flag and Difference
                    // unassigned, so a source row contributes no Difference of its own to the flag
                    // check below.
                    vm.IsSource = true;

                    result.Add(vm);

                    // A source with a null TargetedSiteColumns collection adds only its own row.
                    if (item.TargetedSiteColumns != null)
                    {
                        // The collection is copied with ToList before it is enumerated, and each
                        // target keeps its Flag and Difference.
                        foreach (var t in item.TargetedSiteColumns.ToList())
                        {
                            CompareSiteColumnViewModel tvm = new CompareSiteColumnViewModel();
                            tvm.SiteId = t.SiteId;
                            tvm.ServerRelativeUrl = t.ServerRelativeUrl;
                            tvm.SiteColumnId = t.SiteColumnId;
                            tvm.SiteColumnUniqueId = t.SiteColumnUniqueId;
                            tvm.SiteColumnName = t.SiteColumnName;
                            tvm.Url = t.Url;
                            tvm.Flag = t.Flag;
                            tvm.Difference = t.Difference;
                            tvm.IsSource = false;
                            result.Add(tvm);
                        }
                    }

                }
                // Only targets whose SourceSiteColumn is null are loaded here, because targets
                // that have a source were already added under that source. Unmatched targets are
                // appended after all source groups.
                List<CompareTargetSiteColumn> targetSiteColumn = new List<CompareTargetSiteColumn>(await dbContext.TargetSiteColumns.AsNoTracking().Where(m => m.SourceSiteColumn == null).ToListAsync());
                foreach (var item in targetSiteColumn)
                {
                    CompareSiteColumnViewModel tvm = new CompareSiteColumnViewModel();
                    tvm.SiteId = item.SiteId;
                    tvm.ServerRelativeUrl = item.ServerRelativeUrl;
                    tvm.SiteColumnId = item.SiteColumnId;
                    tvm.SiteColumnUniqueId = item.SiteColumnUniqueId;
                    tvm.SiteColumnName = item.SiteColumnName;
                    tvm.Url = item.Url;
                    tvm.Flag = item.Flag;
                    tvm.Difference = item.Difference;
                    tvm.IsSource = false;
                    result.Add(tvm);
                }

               

                // Reassigned for each ServerRelativeUrl, and the details pass below reuses it.
                List<string> SiteColumnName = new List<string>();

                // Distinct keeps the order in which each URL first appears in result, and a null
                // URL is skipped in both passes.
                List<string> strServerRelativeUri = result.Select(m => m.ServerRelativeUrl).Distinct().ToList();
                bool firstGroup = true;

                foreach (var serverrelative in strServerRelativeUri)
                {
                    if (serverrelative != null)
                    {
                        // Column names are taken only from rows under this URL, in
                        // first-appearance order.
                        SiteColumnName = result.Where(x => x.ServerRelativeUrl == serverrelative).Select(m => m.SiteColumnName).Distinct().ToList();
                        foreach (var colName in SiteColumnName)
                        {
                            // Null and empty names get no rows on either sheet, and the details
                            // pass skips them the same way, so the groups on the two sheets stay
                            // in step.
                            if (colName != null && colName != "")
                            {
                                // Receives exactly one entry per group: "Different", "Same" or
                                // "Details".
                                var Flags = new List<string>();
                                // Matching is by SiteColumnName within the current
                                // ServerRelativeUrl, so a column name shared by several sites
                                // gives each site a group of its own rows.
                                var itemListForFlag = result.Where(m => m.SiteColumnName == colName && m.ServerRelativeUrl == serverrelative).Select(m => m.IsSource).Distinct().ToList();

                                // Collects the Difference values of the group's rows in result
                                // order. Index 1 is normally the first target after the group's
                                // source row.
                                var rowsDataForFlag = result.ToList().Where(m => m.SiteColumnName == colName && m.ServerRelativeUrl == serverrelative).Select(m => m.Difference).AsEnumerable().ToList();

                                // Each matching view model becomes one summary row. FieldCount and
                                // ContentType are both filled from the view model's ContentType.
                                var rowsData = result.ToList().Where(m => m.SiteColumnName == colName && m.ServerRelativeUrl == serverrelative).AsEnumerable().ToList().Select(m => new SiteColumnCompareRow
                                {
                                    Title = m.SiteColumnName,
                                    FieldCount = m.ContentType,
                                    TargetedField = m.TargetedField,
                                    Type = m.Type,
                                    ContentType = m.ContentType
                                    }).ToList();

                                if (rowsData.Count > 0)
                                {
                                    //making header row as false if entrire source rows are missing
                                    List<SiteColumnCompareRow> tempRowsData = new List<SiteColumnCompareRow>();

                                    // For example, a column found only on two targets has the
                                    // IsSource values {false}, so the rows become a blank row
                                    // followed by the two targets, three rows in all.
                                    var emptyRow = new SiteColumnCompareRow();

                                    // A mixed group has the IsSource values {true, false}, so its
                                    // count is 2 and no blank row is added.
                                    if (itemListForFlag.Count <= 1)
                                    {
                                        // When every row for this column name comes from targets
                                        // only (a single distinct IsSource value of false), an
                                        // empty row is put first so the source side shows as
                                        // blank, and the target rows follow it. A
                                        // list with one or more rows always has at least one
                                        // IsSource value here, so index 0 is present.
                                        if (false == (itemListForFlag[0]))
                                        {
                                            tempRowsData.Add(emptyRow);
                                            tempRowsData.AddRange(rowsData);

                                            rowsData = tempRowsData;
                                        }
                                    }
                                    //Added flag here
                                    if (rowsDataForFlag.Count > 1)
                                    {
                                        if (rowsDataForFlag[1] != null)
                                        {
                                            // The flag rests only on the Difference of the second
                                            // row matching this column name. Split always returns
                                            // at least one element, so this count is never zero
                                            // once that Difference is non-null and the "Same"
                                            // branch below is reached only when it is null.
                                            var countDif = rowsDataForFlag[1].Split(',').ToArray();
                                            var tes = countDif.Count();
                                            if (tes > 0)
                                            {
                                                Flags.Add("Different");
                                            }
                                            else
                                            {
                                                Flags.Add("Same");
                                            }                                            
                                        }
                                        else
                                        {
                                            Flags.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        // A group with one matching row, such as a source column
                                        // with no targets or a single unmatched target, is flagged
                                        // "Details".
                                        Flags.Add("Details");
                                    }

                                    // Only the first group exported goes
                                    // through UpdateCompareDifferentSheet; every later group goes
                                    // through UpdateCompareSameSheet with 1 as its integer
                                    // argument. The order of strServerRelativeUri and
                                    // SiteColumnName therefore decides which group takes that
                                    // first call.
                                    if (firstGroup)
                                    {
                                        firstGroup = false;
                                        // The callback ignores its filepath argument and reports
                                        // msgSiteColumn under the SiteColumn type name. When no
                                        // indicator is set, null is passed instead.
                                        this.UpdateCompareDifferentSheet("Site Columns", sheetId, rowsData, XlsxExporter.SheetType.Details, indicator != null ? (Action<string>)(filepath => this.indicator(msgSiteColumn, SPInfoType.SiteColumn.ToString())) : null, cts, Flags, true, null);
                                    }
                                    else
                                    {
                                        // Uses the same sheet name, sheetId, Flags and callback as
                                        // the first group. Only the method and its integer
                                        // argument differ.
                                        this.UpdateCompareSameSheet("Site Columns", sheetId, rowsData, 1, indicator != null ? (Action<string>)(filepath => this.indicator(msgSiteColumn, SPInfoType.SiteColumn.ToString())) : null, cts, Flags, true, null);
                                    }
                                }
                            }
                        }

                    }

                }

                // Moves to the details sheet, and resetting firstGroup lets the first detail group
                // take the UpdateCompareDifferentSheet call again.
                sheetId++;
                firstGroup = true;

                // Walks the same URLs and column names in the same order as the summary pass, so
                // the n-th detail block matches the n-th summary group.
                foreach (var serverrelative in strServerRelativeUri)
                {
                    if (serverrelative != null)
                    {
                        SiteColumnName = result.Where(x => x.ServerRelativeUrl == serverrelative).Select(m => m.SiteColumnName).Distinct().ToList();
                        foreach (var colName in SiteColumnName)
                        {
                            if (colName != null && colName != "")
                            {
                                // These are the group's distinct IsSource values, used only for
                                // the target-only check below.
                                var itemList = result.Where(m => m.SiteColumnName == colName && m.ServerRelativeUrl == serverrelative).Select(m => m.IsSource).Distinct().ToList();

                                // Despite the name, this holds the distinct SiteColumnUniqueId
                                // values of the group's rows.
                                var contentTypeUniqueId = result.Where(m => m.SiteColumnName == colName && m.ServerRelativeUrl == serverrelative).Select(m => m.SiteColumnUniqueId).Distinct().ToList();
                                
                                // Site columns are looked up by matching the distinct
                                // SiteColumnUniqueId values of this group against uniqueId, one
                                // query per column name.
                                List<SiteColumn> siteColumns = await dbContext.SiteColumns.AsNoTracking().Where(m => contentTypeUniqueId.Contains(m.uniqueId)).ToListAsync();
                                // A column with no stored SiteColumn row still gets a blank block,
                                // so the blocks stay in step with the summary groups that
                                // CompareHyperlinks links by position.
                                if (siteColumns.Count == 0)
                                    siteColumns.Add(new SiteColumn());

                                if (siteColumns.Count > 0)
                                {
                                    //making header row as false if entrire source rows are missing
                                    List<SiteColumn> tempRowsData = new List<SiteColumn>();

                                    var emptyRow = new SiteColumn();

                                    // A group whose IsSource values include true keeps its
                                    // SiteColumns rows unchanged, with no leading blank.
                                    if (itemList.Count <= 1)
                                    {
                                        // Same target-only rule as on the summary sheet: an empty
                                        // SiteColumn goes first and every match follows it, so the
                                        // detail rows line up with the summary rows.
                                        if (false == (itemList[0]))
                                        {
                                            tempRowsData.Add(emptyRow);
                                            tempRowsData.AddRange(siteColumns);

                                            siteColumns = tempRowsData;
                                        }
                                    }



                                    if (firstGroup)
                                    {
                                        firstGroup = false;
                                        // The first detail group fixes FieldViewModel as the row
                                        // type. SchemaXml is passed through SubstringTillLength
                                        // with 50000, and ContentType is read from the related
                                        // ContentType's ContentTypeId. No flags are passed, and
                                        // the bool argument is false here, whereas the summary
                                        // sheet passes true.
                                        this.UpdateCompareDifferentSheet<FieldViewModel>("Site Columns Details", sheetId, siteColumns.Select(p => new FieldViewModel()
                                        {
                                            Title = p.Title,
                                            Name = p.Name,
                                            SchemaXML = p.SchemaXml.SubstringTillLength(50000),
                                            StaticName = p.staticName,
                                            Description = p.Description,
                                            Type = p.type,
                                            TypeDisplayName = p.TypeDisplayName,
                                            ContentType = p.ContentType.ContentTypeId
                                        }), XlsxExporter.SheetType.Details, indicator != null ? (Action<string>)(filepath => this.indicator(msgSiteColumn2, SPInfoType.SiteColumn.ToString())) : null, cts, null, false, null);

                                    }
                                    else
                                    {
                                        // Later detail groups use the same FieldViewModel mapping
                                        // as the first one, with 3 as the integer argument and the
                                        // msgSiteColumn2 callback.
                                        this.UpdateCompareSameSheet("Site Columns Details", sheetId, siteColumns.Select(p => new FieldViewModel()
                                        {
                                            Title = p.Title,
                                            Name = p.Name,
                                            SchemaXML = p.SchemaXml.SubstringTillLength(50000),
                                            StaticName = p.staticName,
                                            Description = p.Description,
                                            Type = p.type,
                                            TypeDisplayName = p.TypeDisplayName,
                                            ContentType = p.ContentType.ContentTypeId
                                        }), 3, indicator != null ? (Action<string>)(filepath => this.indicator(msgSiteColumn2, SPInfoType.SiteColumn.ToString())) : null, cts, null, false, null);

                                    }
                                }
                            }
                        }

                    }



                }
                // Runs once, after both passes have written their rows, and takes the summary
                // sheet name first and the details sheet name second.
                this.CompareHyperlinks("Site Columns", "Site Columns Details");
            }
            // The returned value is the details sheet's id, one more than the sheetId passed in.
            return sheetId;
        }
    }

    /// <summary>
    /// Holds the row shape written to the "Site Columns" summary sheet. The blank row that is put
    /// first for target-only groups is a default instance of it.
    /// </summary>
    internal class SiteColumnCompareRow
    {
        /// <summary>
        /// Filled from the view model's SiteColumnName.
        /// </summary>
        public string Title { get; set; }

        /// <summary>
        /// Filled from the view model's ContentType value, not from a count.
        /// </summary>
        public int FieldCount { get; set; }

        /// <summary>
        /// Copied from the view model's TargetedField.
        /// </summary>
        public string TargetedField { get; set; }

        public string Type { get; set; }

        /// <summary>
        /// Receives the same value as FieldCount.
        /// </summary>
        public int ContentType { get; set; }
    }
}
