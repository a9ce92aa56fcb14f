/*
 * Builds two comparison worksheets for list columns: a summary sheet named "List Columns" at the
 * given sheet id, and a detail sheet named "List Column Details" at the next id. FormatListColumns
 * flattens every source list column, the target columns matched to it, and target columns with no
 * source into one list of CompareListColumnViewModel rows tagged by IsSource. It walks that list
 * twice, grouped by ListUrl and then by ListName. The first pass writes target rows under a Same,
 * Different or Details header, and the second loads ListColumn records by unique id and writes
 * them as FieldViewModel rows. In each pass the first group opens the sheet and later groups go to
 * its other side, and CompareHyperlinks is then called with both sheet names.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;
using System.Linq.Expressions;
using System.Threading;
using System.Threading.Tasks;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Returns the detail sheet's id, which is one more than sheetId, since the summary sheet
        /// takes sheetId itself.
        /// </summary>
        public async Task<int> FormatListColumns(int sheetId, CancellationTokenSource cts)
        {
            // The context stays open through both passes, because the detail pass queries
            // ListColumns once per list name.
            using (SharePointContext ctx = new SharePointContext(connectionString))
            {

                List<CompareSourceListColumn> items = new List<CompareSourceListColumn>();
                // AsNoTracking loads the rows read-only, so the context does not track them for
                // saving.
                items = await ctx.SourceListColumns.AsNoTracking().ToListAsync();

                List<CompareListColumnViewModel> data = new List<CompareListColumnViewModel>();
                foreach (CompareSourceListColumn m_data in items)
                {
                    CompareListColumnViewModel _data = new CompareListColumnViewModel();
                    _data.ListId = m_data.ListId;
                    _data.ListName = m_data.ListName;
                    _data.ListUrl = m_data.ListUrl;
                    _data.ListUniqueId = m_data.ListUniqueId;
                    _data.ListColumnId = m_data.ListColumnId;
                    _data.ListColumnName = m_data.ListColumnName;
                    _data.ListColumnUniqueId = m_data.ListColumnUniqueId;
                    _data.ParentWebUrl = m_data.ParentWebUrl;
                    _data.ImageUrl = m_data.ImageUrl;
                    _data.JobId = m_data.jobId;
                    // Source rows have no Flag or Difference set. Only target rows carry those
                    // values.
                    _data.IsSource = true;
                    data.Add(_data);

                    // Each source row is followed directly in data by its matched targets, so data
                    // keeps the order source, its targets, next source.
                    if (m_data.TargetedListColumns != null)
                    {
                        foreach (CompareTargetListColumn t_data in m_data.TargetedListColumns.ToList())
                        {
                            CompareListColumnViewModel _data1 = new CompareListColumnViewModel();
                            _data1.ListId = t_data.ListId;
                            _data1.ListName = t_data.ListName;
                            _data1.ListUrl = t_data.ListUrl;
                            _data1.ListUniqueId = t_data.ListUniqueId;
                            _data1.ListColumnId = t_data.ListColumnId;
                            _data1.ListColumnName = t_data.ListColumnName;
                            _data1.ListColumnUniqueId = t_data.ListColumnUniqueId;
                            _data1.JobId = t_data.jobId;
                            _data1.Flag = t_data.Flag;
                            _data1.Difference = t_data.Difference;
                            _data1.ParentWebUrl = t_data.ParentWebUrl;
                            _data1.ImageUrl = t_data.ImageUrl;
                            _data1.IsSource = false;
                            data.Add(_data1);
                        }

                    }
                }

                List<CompareTargetListColumn> m_items = new List<CompareTargetListColumn>();
                // Targets whose SourceListColumn is null have no matching source column. They are
                // appended after all the source groups so that they still show up in both sheets.
                m_items = await ctx.TargetListColumns.AsNoTracking().Where(m => m.SourceListColumn == null).ToListAsync();

                foreach (CompareTargetListColumn data2 in m_items)
                {
                    CompareListColumnViewModel _data = new CompareListColumnViewModel();
                    _data.ListId = data2.ListId;
                    _data.ListName = data2.ListName;
                    _data.ListUrl = data2.ListUrl;
                    _data.ListUniqueId = data2.ListUniqueId;
                    _data.ListColumnId = data2.ListColumnId;
                    _data.ListColumnName = data2.ListColumnName;
                    _data.ListColumnUniqueId = data2.ListColumnUniqueId;
                    _data.JobId = data2.jobId;
                    _data.Flag = data2.Flag;
                    _data.Difference = data2.Difference;
                    _data.ParentWebUrl = data2.ParentWebUrl;
                    _data.ImageUrl = data2.ImageUrl;
                    _data.IsSource = false;
                    data.Add(_data);
                }


                List<string> diff_ListUrl = new List<string>();
                // This may hold a null ListUrl; both passes skip it rather than writing a group
                // for it.
                diff_ListUrl = (from m_data in data select m_data.ListUrl).Distinct().ToList();


                // The progress indicator is optional. When it is null, no progress is shown and
                // null callbacks are passed to the sheet writers.
                if (indicator != null)
                    indicator.CircularProgressAction(true);

                // summaryStarted picks which writer gets the group, so it must be set before the
                // first write and never reset in this pass.
                bool summaryStarted = false;



                foreach (string list_url in diff_ListUrl)
                {
                    if (list_url != null)
                    {
                        List<string> diff_ListColumns = new List<string>();
                        // The loop variable columnName holds ListName values, not column names. It
                        // groups rows by list name inside one list URL.
                        diff_ListColumns = (from m_data in data where m_data.ListUrl == list_url select m_data.ListName).Distinct().ToList();

                        foreach (string columnName in diff_ListColumns)
                        {
                            if (columnName != null)
                            {
                                // Empty and null names are both skipped, so rows without a
                                // ListName never reach either sheet.
                                if (columnName != "")
                                {
                                    List<string> list_header = new List<string>();
                                    // This matches on ListName and ListUrl. A single false value
                                    // means the name was only found on target rows.
                                    List<bool> is_source_list = (from m_data in data where m_data.ListName == columnName && m_data.ListUrl == list_url select m_data.IsSource).Distinct().ToList();
                                    // data.ToList() makes a new list with the same row objects.
                                    // Filters over it give the same results as filters over data.
                                    List<CompareListColumnViewModel> _data = data.ToList();
                                    // The flags come from the target rows for this list only.
                                    List<string> flag_list = (from m_data in _data where m_data.IsSource == false && m_data.ListName == columnName && m_data.ListUrl == list_url select m_data.Flag).ToList();
                                    // Only target rows are written to the summary. A name that has
                                    // source rows but no target rows yields an empty
                                    // aggregated_data and is skipped at the Count check.
                                    List<CompareListColumnViewModel> temp_data = (from m_data in _data where m_data.IsSource == false && m_data.ListName == columnName && m_data.ListUrl == list_url select m_data).AsEnumerable().ToList<CompareListColumnViewModel>();
                                    // Each target row becomes its own single-row group, so two
                                    // matched targets produce two groups.
                                    List<List<CompareListColumnViewModel>> aggregated_data = temp_data.Select(i => new List<CompareListColumnViewModel> { i }).ToList();

                                    if (aggregated_data.Count > 0)
                                    {
                                        List<List<CompareListColumnViewModel>> new_aggregated_data = new List<List<CompareListColumnViewModel>>();
                                        List<CompareListColumnViewModel> itemToAdd = new List<CompareListColumnViewModel>();
                                        // When the name appears only on target rows, an empty
                                        // group is put first, followed by the first target group
                                        // alone. For example, one unmatched target t1 gives [[],
                                        // [t1]].
                                        if (is_source_list.Count == 1)
                                        {
                                            if (is_source_list[0] == false)
                                            {
                                                new_aggregated_data.Add(itemToAdd);
                                                new_aggregated_data.Add(aggregated_data[0]);
                                                aggregated_data = new_aggregated_data;
                                            }
                                        }
                                        // The header depends on the second target flag. For flags
                                        // [null, "Title,Type"] it is "Different", for [x, null] it
                                        // is "Same", and with one or no flags it is "Details".
                                        if (flag_list.Count > 1)
                                        {
                                            if (flag_list[1] != null)
                                            {
                                                int difference = flag_list[1].Split(',').ToArray().Count<string>();
                                                if (difference > 0)
                                                    list_header.Add("Different");
                                                else
                                                    list_header.Add("Same");
                                            }
                                            else
                                                list_header.Add("Same");
                                        }
                                        else
                                            list_header.Add("Details");

                                        // Only the first group written goes through
                                        // UpdateCompareDifferentSheet on the left side. Every
                                        // later group goes through UpdateCompareSameSheet on the
                                        // right side of the same sheet.
                                        if (!summaryStarted)
                                        {
                                            summaryStarted = true;
                                            UpdateCompareDifferentSheet<List<CompareListColumnViewModel>>("List Columns", sheetId, aggregated_data, SheetType.Left, (indicator != null ? new Action<string>(UpdateCompareSheetName) : (Action<string>)null), cts, list_header, true, (Expression<Func<string, bool>>)null);
                                        }
                                        else
                                            UpdateCompareSameSheet<List<CompareListColumnViewModel>>("List Columns", sheetId, aggregated_data, SheetType.Right, (indicator != null ? new Action<string>(UpdateCompareSameSheetName) : (Action<string>)null), cts, list_header, true, (Expression<Func<string, bool>>)null);
                                    }
                                }
                            }
                        }
                    }
                }

                // The detail sheet uses the next sheet id. This incremented value is also what the
                // method returns.
                sheetId++;
                // detailsStarted does the same job for the detail sheet as summaryStarted does for
                // the summary sheet.
                bool detailsStarted = false;
                foreach (string list_url in diff_ListUrl)
                {
                    if (list_url != null)
                    {
                        // Unlike the summary pass, names here come from rows already filtered by
                        // URL. Both ways give the same set of names for a URL.
                        List<CompareListColumnViewModel> fileredListColumns = data.ToList().Where(m => m.ListUrl == list_url).ToList();
                        List<string> distinct_columns = (from m_data in fileredListColumns select m_data.ListName).Distinct().ToList();

                        foreach (string columnName in distinct_columns)
                        {
                            if (columnName != null)
                            {
                                if (columnName != "")
                                {
                                    // As in the summary pass, this filters on both ListName and
                                    // ListUrl.
                                    List<bool> is_source_list = (from m_data in data where m_data.ListName == columnName && m_data.ListUrl == list_url select m_data.IsSource).Distinct().ToList();
                                    // Every non-empty name here came from a row with this URL, so
                                    // is_source_list below has at least one entry and
                                    // is_source_list[0] can be read safely.
                                    List<int> columnUniqueId = (from m_data in data where m_data.ListName == columnName && m_data.ListUrl == list_url select m_data.ListColumnUniqueId).Distinct().ToList();


                                    // Contains on the local list of ids is turned into a single
                                    // SQL IN query. This runs one query per list name, and an
                                    // empty result skips that name entirely.
                                    List<ListColumn> listColumns = await ctx.ListColumns.AsNoTracking().Where(m => columnUniqueId.Contains(m.uniqueId)).ToListAsync();
                                    if (listColumns.Count > 0)
                                    {
                                        List<ListColumn> new_aggregated_data = new List<ListColumn>();
                                        ListColumn itemToAdd = new ListColumn();
                                        // A single value of false means the name exists only on
                                        // targets. A blank ListColumn is then put first so it
                                        // fills the source slot, and only the first loaded column
                                        // is kept after it.
                                        if (is_source_list.Count <= 1)
                                        {
                                            if (is_source_list[0] == false)
                                            {
                                                new_aggregated_data.Add(itemToAdd);
                                                new_aggregated_data.Add(listColumns[0]);
                                                listColumns = new_aggregated_data;
                                            }
                                        }
                                        // As on the summary sheet, the first group written
                                        // starts the detail sheet through
                                        // UpdateCompareDifferentSheet, and the rest go to the
                                        // target side.
                                        if (!detailsStarted)
                                        {
                                            detailsStarted = true;
                                            // Select is deferred, so each FieldViewModel,
                                            // including one built from the blank ListColumn, is
                                            // created only when the writer enumerates the
                                            // sequence.
                                            UpdateCompareDifferentSheet<FieldViewModel>("List Column Details", sheetId, listColumns.Select<ListColumn, FieldViewModel>((Func<ListColumn, FieldViewModel>)(m => new FieldViewModel(m))), SheetType.Detail, (indicator != null ? new Action<string>(UpdateCompareDetailSheetName) : (Action<string>)null), cts, (List<string>)null, false, (Expression<Func<string, bool>>)null);
                                        }
                                        else
                                            UpdateCompareSameSheet<FieldViewModel>("List Column Details", sheetId, listColumns.Select<ListColumn, FieldViewModel>((Func<ListColumn, FieldViewModel>)(m => new FieldViewModel(m))), SheetType.Detail_Target, (indicator != null ? new Action<string>(UpdateCompareDetailTargetSheetName) : (Action<string>)null), cts, (List<string>)null, false, (Expression<Func<string, bool>>)null);

                                    }

                                }


                            }
                        }
                    }
                }

                // The indicator is switched off only after both sheets are written, which matches
                // the switch-on before the first pass.
                if (indicator != null)
                    indicator.CircularProgressAction(false);

                // This is called once both sheets have been filled, with the summary sheet name
                // first and the detail sheet name second.
                CompareHyperlinks("List Columns", "List Column Details");
            }
            // The caller gets the id of the detail sheet, which is the last sheet this method
            // writes to.
            return sheetId;
        }
    }
}
