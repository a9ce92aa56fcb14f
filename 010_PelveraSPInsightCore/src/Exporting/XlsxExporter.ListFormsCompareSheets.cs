/*
 * Exports the comparison of list forms into two worksheets of the open workbook: a summary sheet
 * and a details sheet. ExportListForms first flattens each source list form, its matched target
 * forms and any target forms without a source into one list of view models marked by IsSource. It
 * then walks that list grouped by ListUrl and ListFormUrl and writes one block of rows per form.
 * The first block creates the sheet and later blocks append to it. The details sheet goes to the
 * next sheet id, repeats the same grouping over full ListForm records, and CompareHyperlinks links
 * the two sheets at the end.
 */
#region using statements

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;
using System.Security;
using System.Threading;
using DocumentFormat.OpenXml.Drawing;
using System.Windows.Forms;
using Microsoft.SharePoint.Client;
using System.ComponentModel.DataAnnotations;
using System.Threading.Tasks;
using System.Web.UI;
using System.Web.UI.WebControls;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using List = Pelvera.SPInsight.Core.Queries.List;
using System.Xml.XPath;
using DataType = DocumentFormat.OpenXml.Spreadsheet.DataType;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Compare;

#endregion

namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// Encapsulates an open Excel Spreadsheet (.xlsx) file to provide
    /// methods for retrieving and interoperating with the worksheet's cells
    /// and contents.
    /// </summary>
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Writes the summary to sheetId and the details to sheetId + 1, then returns sheetId + 1.
        /// Progress messages go to indicator only when it is not null, and cts is passed on to each
        /// sheet writer.
        /// </summary>
        public async Task<int> ExportListForms(int sheetId, CancellationToken cts)
        {
            // Loaded without change tracking because these records are only read to build rows.
            var Source_compareListForms = await this.dbContext.SourceListForms.AsNoTracking().ToListAsync();
            var TotalCompareListForms = new List<CompareListFormViewModel>();
            foreach (var Source_compareListForm in Source_compareListForms)
            {
                var CompareListFormModel = new CompareListFormViewModel();
                CompareListFormModel.ListId = Source_compareListForm.ListId;
                CompareListFormModel.ListName = Source_compareListForm.ListName;
                CompareListFormModel.ListUrl = Source_compareListForm.ListUrl;
                CompareListFormModel.ListUniqueId = Source_compareListForm.ListUniqueId;
                CompareListFormModel.ListFormId = Source_compareListForm.ListFormId;
                CompareListFormModel.ListFormUrl = Source_compareListForm.ListFormUrl;
                CompareListFormModel.ListFormUniqueId = Source_compareListForm.ListFormUniqueId;
                CompareListFormModel.ParentWebUrl = Source_compareListForm.ParentWebUrl;
                CompareListFormModel.ImageUrl = Source_compareListForm.ImageUrl;
                CompareListFormModel.JobId = Source_compareListForm.jobId;
                // Source rows never copy Flag or Difference, so those keep their default values.
                // The status below reads Difference only from the second row of a block, which is
                // never a source row's.
                CompareListFormModel.IsSource = true;
                TotalCompareListForms.Add(CompareListFormModel);
                // A source with no matched targets still contributes its own row.
                if (Source_compareListForm.TargetedListForms != null)
                {
                    // Each target is added right after its source, so within a shared form URL the
                    // source row comes first.
                    foreach (var Target_compareListForm in Source_compareListForm.TargetedListForms.ToList())
                    {
                        var CompareListFormModelTarget = new CompareListFormViewModel();
                        CompareListFormModelTarget.ListId = Target_compareListForm.ListId;
                        CompareListFormModelTarget.ListName = Target_compareListForm.ListName;
                        CompareListFormModelTarget.ListUrl = CompareListFormModelTarget.ListUrl;
                        CompareListFormModelTarget.ListUrl = Target_compareListForm.ListUrl;
                        CompareListFormModelTarget.ListUniqueId = Target_compareListForm.ListUniqueId;
                        CompareListFormModelTarget.ListFormId = Target_compareListForm.ListFormId;
                        CompareListFormModelTarget.ListFormUrl = Target_compareListForm.ListFormUrl;
                        CompareListFormModelTarget.ListFormUniqueId = Target_compareListForm.ListFormUniqueId;
                        CompareListFormModelTarget.JobId = Target_compareListForm.jobId;
                        CompareListFormModelTarget.Flag = Target_compareListForm.Flag;
                        CompareListFormModelTarget.Difference = Target_compareListForm.Difference;
                        CompareListFormModelTarget.ParentWebUrl = Target_compareListForm.ParentWebUrl;
                        CompareListFormModelTarget.ImageUrl = Target_compareListForm.ImageUrl;
                        CompareListFormModelTarget.IsSource = false;
                        TotalCompareListForms.Add(CompareListFormModelTarget);
                    }
                }

            }

            // Targets whose SourceListForm is null have no source counterpart and so were not
            // reached through TargetedListForms above. They are added here as target-only rows.
            var Target_compareListForms_NOT_Exists = await this.dbContext.TargetListForms.AsNoTracking().Where(m => m.SourceListForm == null).ToListAsync();
            foreach (var Target_compareListForm in Target_compareListForms_NOT_Exists.ToList())
            {
                var CompareListFormModelTarget = new CompareListFormViewModel();
                CompareListFormModelTarget.ListId = Target_compareListForm.ListId;
                CompareListFormModelTarget.ListName = Target_compareListForm.ListName;
                CompareListFormModelTarget.ListUrl = Target_compareListForm.ListUrl;
                CompareListFormModelTarget.ListUniqueId = Target_compareListForm.ListUniqueId;
                CompareListFormModelTarget.ListFormId = Target_compareListForm.ListFormId;
                CompareListFormModelTarget.ListFormUrl = Target_compareListForm.ListFormUrl;
                CompareListFormModelTarget.ListFormUniqueId = Target_compareListForm.ListFormUniqueId;
                CompareListFormModelTarget.JobId = Target_compareListForm.jobId;
                CompareListFormModelTarget.Flag = Target_compareListForm.Flag;
                CompareListFormModelTarget.Difference = Target_compareListForm.Difference;
                CompareListFormModelTarget.ParentWebUrl = Target_compareListForm.ParentWebUrl;
                CompareListFormModelTarget.ImageUrl = Target_compareListForm.ImageUrl;
                CompareListFormModelTarget.IsSource = false;
                TotalCompareListForms.Add(CompareListFormModelTarget);
            }


            var ListUrl_list = new List<string>();
            // Takes each distinct ListUrl, including null if any row has one. Null groups are
            // skipped in both loops below.
            var listFormUrls = TotalCompareListForms.Select(m => m.ListUrl).Distinct().ToList();
            // These flags let the first form written create its sheet and every later form append
            // to it, tracked separately for the summary and the details sheet.
            bool summarySheetCreated = false;
            bool detailsSheetCreated = false;
            foreach (string listFormUrl in listFormUrls)
            {
                if (listFormUrl != null)
                {
                    // Within one list, each distinct form URL becomes one comparison block. A
                    // source and its target that share a form URL fall into the same block.
                    ListUrl_list = TotalCompareListForms.Where(m => m.ListUrl == listFormUrl).Select(m => m.ListFormUrl).Distinct().ToList();
                    foreach (string url in ListUrl_list)
                    {
                        // Forms with an empty or null form URL are skipped here and in the details
                        // loop, so they appear in neither sheet.
                        if (url != "" && url != null)
                        {
                            List<string> status = new List<string>();
                            // Collects the distinct IsSource values of the block: [true, false]
                            // when both sides exist, [true] for source only, [false] for target
                            // only.
                            var difference = TotalCompareListForms.Where(m => m.ListFormUrl == url && m.ListUrl == listFormUrl).Select(m => m.IsSource).Distinct().ToList();
                            // Holds the Difference value of each row in the block, in list order,
                            // so index 1 belongs to the row after the first.
                            var jobId = TotalCompareListForms.ToList().Where(m => m.ListFormUrl == url && m.ListUrl == listFormUrl).AsEnumerable().Select(m => m.Difference).ToList();
                            // Converts each row of the block to the summary sheet's row type
                            // through CompareHelper.ToCompareListFormRow.
                            List<CompareListFormRow> sortedListFormViewModels = TotalCompareListForms.ToList().Where(m => m.ListFormUrl == url && m.ListUrl == listFormUrl).AsEnumerable().ToList().Select(m => CompareHelper.ToCompareListFormRow(m)).ToList();
                            if (sortedListFormViewModels.Count > 0)
                            {
                                var rows = new List<CompareListFormRow>();
                                var rows1 = new CompareListFormRow();
                                // When the block has only target rows, an empty row is put first
                                // so the target sits in the second position. Example: a
                                // target-only form gives difference [false], so the rows become
                                // [empty, target]. This padding does not touch jobId, which still
                                // has one entry.
                                if (difference.Count > 0 && difference.Count <= 1 && !difference[0])
                                {
                                    rows.Add(rows1);
                                    rows.Add(sortedListFormViewModels[0]);
                                    sortedListFormViewModels = rows;
                                }
                                // Two or more rows means a source and at least one target, and
                                // only the second row's Difference is checked. Example: a target
                                // Difference of "Title,Url" splits into 2 parts, so the block is
                                // marked Different.
                                if (jobId.Count > 1)
                                {

                                    // Split always returns at least one element for a non-null
                                    // string, so any non-null Difference on the second row gives
                                    // "Different". Only a null Difference gives "Same" here.
                                    if (jobId[1] != null)
                                    {
                                        int difference_out =
                                            jobId[1].Split(',').ToArray().Count();
                                        if (difference_out > 0)
                                        {

                                            status.Add("Different");
                                        }
                                        else
                                        {
                                            status.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        status.Add("Same");
                                    }
                                }
                                else
                                {
                                    // A single row, whether source-only or a padded target-only
                                    // block, has nothing to compare against and is marked Details.
                                    status.Add("Details");
                                }
                                // The first form written creates the sheet with its header.
                                // Every later form is appended to that existing sheet.
                                if (!summarySheetCreated)
                                {
                                    summarySheetCreated = true;
                                    UpdateCompareDifferentSheet("List Forms", sheetId, sortedListFormViewModels,
                                                    SheetType.Compare_Header_Formatting_Center, indicator == null ? (Action<string>)null : x =>
                                                    {
                                                        // Each progress message from the writer is prefixed
                                                        // with the sheet's context before it is reported.
                                                        indicator.Report(new ProgressStatus() { Status = "Importing List Forms: " + x });
                                                    }, cts, status);
                                }
                                else
                                {
                                    UpdateCompareSameSheet("List Forms", sheetId, sortedListFormViewModels,
                                                    1, indicator == null ? (Action<string>)null : x =>
                                                    {
                                                        indicator.Report(new ProgressStatus() { Status = "Importing List Forms: " + x });
                                                    }, cts, status);
                                }

                            }
                        }

                    }
                }



            }


            // Moves the details sheet to the next sheet id. This is also the value returned at the
            // end.
            sheetId++;

            foreach (var ListUrl in listFormUrls)
            {
                if (ListUrl != null)
                {
                    // Repeats the summary loop's grouping by list URL and then by distinct form
                    // URL.
                    var listFormUrl_list = TotalCompareListForms.Where(m => m.ListUrl == ListUrl).Select(m => m.ListFormUrl).Distinct().ToList();
                    foreach (string columnName in listFormUrl_list)
                    {

                        if (columnName != null && columnName != "")
                        {
                            // Applies the same IsSource test as the summary. The block always has
                            // at least one row because columnName was taken from it, so index 0
                            // exists.
                            var successSame_visibility =
                                TotalCompareListForms.Where(
                                        m => m.ListFormUrl == columnName && m.ListUrl == ListUrl)
                                    .Select(m => m.IsSource)
                                    .Distinct()
                                    .ToList();
                            // Gathers the unique ids of the block's forms, which are used to fetch
                            // their full records.
                            var listFormUniqueId = TotalCompareListForms.Where(
                                    m => m.ListFormUrl == columnName && m.ListUrl == ListUrl)
                                .Select(m => m.ListFormUniqueId)
                                .Distinct()
                                .ToList();

                            // Fetches the full ListForm records whose uniqueId is in that set. A
                            // block whose ids match no record writes nothing to the details sheet.
                            var LisFormDetails = await this.dbContext.ListForms.AsNoTracking().Where(m => listFormUniqueId.Contains(m.uniqueId)).ToListAsync();
                            if (LisFormDetails.Count > 0)
                            {
                                var rows = new List<ListForm>();
                                var rows1 = new ListForm();
                                // Target-only blocks get an empty ListForm first, in the same way
                                // as the summary padding. After padding, only the first fetched
                                // record is kept.
                                if (successSame_visibility.Count <= 1 && !successSame_visibility[0])
                                {
                                    rows.Add(rows1);
                                    rows.Add(LisFormDetails[0]);
                                    LisFormDetails = rows;

                                }
                                // The first details block creates the sheet and later ones append
                                // to it, as with the summary sheet.
                                if (!detailsSheetCreated)
                                {
                                    detailsSheetCreated = true;
                                    // Each record is wrapped in a ListFormViewModel before it is
                                    // written.
                                    UpdateCompareDifferentSheet("List Form Details", sheetId,
                                        LisFormDetails.Select(list_form => new ListFormViewModel(list_form)),
                                        SheetType.Compare_Header_Formatting_Center, indicator == null ? (Action<string>)null : x =>
                                        {
                                            indicator.Report(new ProgressStatus() { Status = "Importing List Form Details: " + x });
                                        }, cts, null, false);
                                }
                                else
                                {
                                    UpdateCompareSameSheet("List Form Details", sheetId,
                                        LisFormDetails.Select(list_form => new ListFormViewModel(list_form)),
                                        3, indicator == null ? (Action<string>)null : x =>
                                        {
                                            indicator.Report(new ProgressStatus() { Status = "Importing List Form Details: " + x });
                                        }, cts, null, false);
                                }
                            }
                        }
                    }

                }


            }
            //CompareHyperlink
            CompareHyperlinks("List Forms", "List Form Details");
            // The hyperlinks between the two sheets are added only after every block of both
            // sheets has been written.
            return sheetId;
        }

    }
}
