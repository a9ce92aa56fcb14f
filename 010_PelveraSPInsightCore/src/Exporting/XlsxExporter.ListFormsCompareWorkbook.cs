/*
 * Builds an xlsx workbook that compares list forms between a source and a target site. The method
 * first pairs source and target forms by list URL and case-insensitive form name. For each pair it
 * compares fields by column name and ListUniqueId, and it gathers unmatched forms and fields into
 * per-site string lists and a difference-flag list. It then creates the file and, depending on the
 * export options, writes either one summary sheet or one sheet per common form plus a source-site
 * and a target-site sheet of forms and fields, sorting each sheet after it is written. The sheetId
 * counter and the reused Sheet object advance after every sheet so each sheet gets its own
 * relationship id, and the optional progress callback gets a status message before each stage.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Returns 0 once the document is closed; any exception from fetching, comparing or writing
        /// reaches the caller. When HasOnlySummaryResult is set, the comparison is skipped and only
        /// the summary sheet is written from resultTable. Otherwise exportRows feeds the per-form
        /// sheets, and the first two column names of resultTable are the sort keys for the
        /// form-field sheets.
        /// </summary>
        public async Task<int> ExportCompareResultAsync(string outputFile, DataTable resultTable, Queue<List<string>> exportRows, ExportOptionsModel exportOptions, CancellationToken cts)
        {
            // Counter behind the relationship ids "rId0", "rId1" and so on; it is incremented
            // after each sheet written below.
            var sheetId = 0;
            var sourceFormDetails = await compareResultHelper.GetSourceListFormAsync(cts);
            var targetFormDetails = await compareResultHelper.GetTargetListFormAsync(cts);
            // Forms present on both sites; ListFormUniqueId here is reused as a count of matches,
            // starting at 1.
            var commonFormDetails = new List<CompareListFormViewModel>();
            // Row lists for the two form-field sheets; every field-difference row adds one entry
            // to the source list, the target list and the flag list at once.
            var srcFormsAndFields = new List<string>();
            var trgFormsAndFields = new List<string>();
            var diffFormsAndFields = new List<bool>();
            // Rows read back from the source form details through the data mapper, used to look up
            // the field ids of unmatched forms.
            var spItemForms = new List<ListForm>();
            if (!exportOptions.HasOnlySummaryResult)
            {
                foreach (var src in sourceFormDetails)
                {
                    // The ListUrl filter already limits this to the same list, so the inner check
                    // effectively adds only the case-insensitive name comparison.
                    foreach(var trg in targetFormDetails.Where(m=>m.ListUrl == src.ListUrl))
                    {
                        if (src.ListFormName.ToLower() == trg.ListFormName.ToLower() && src.ListUrl == trg.ListUrl)
                        {
                            // Matched forms on both sides get ListFormUniqueId 0, so the
                            // Name-gathering loops below pick up every matched form.
                            src.OtherSiteFormName = trg.ListFormName;
                            src.ListFormUniqueId = 0;
                            trg.ListFormUniqueId = 0;

                            // The lookup compares names case-sensitively against the source name,
                            // so a source form that matches two target names differing only by
                            // case increments the existing entry instead of adding a second one,
                            // leaving its count at 2.
                            var commonForm = commonFormDetails.Where(m => m.ListFormUrl == src.ListFormName && m.ListUrl == src.ListUrl);
                            if (commonForm.Any())
                                commonForm.SingleOrDefault().ListFormUniqueId++;
                            else
                                commonFormDetails.Add(new CompareListFormViewModel()
                                {
                                    ListFormName = src.ListFormName,
                                    ListName = src.ListName,
                                    ListFormUrl = src.ListFormName,
                                    ListUrl = src.ListUrl,
                                    OtherSiteFormName = src.OtherSiteFormName,
                                    ListFormUniqueId = 1
                                });
                        }
                    }
                }
                // The source and target loops run independently, so the two lists can differ in
                // length at this point.
                foreach (var item in sourceFormDetails.Where(m => m.ListFormUniqueId == 0))
                    srcFormsAndFields.Add(item.Name);
                foreach (var item in targetFormDetails.Where(m => m.ListFormUniqueId == 0))
                    trgFormsAndFields.Add(item.Name);

                foreach (var src in commonFormDetails)
                {
                    // Both fetches use the source form name, which equals the target name apart
                    // from letter case.
                    var srcFields = await compareResultHelper.GetSourceListFieldAsync(src.ListFormName, src.ListUrl, cts);
                    var trgFields = await compareResultHelper.GetTargetListFieldAsync(src.ListFormName, src.ListUrl, cts);
                    // One zero counter per source field and per target field, indexed by
                    // ListUniqueId - 1; every field's ListUniqueId must lie between 1 and
                    // srcFields.Count + trgFields.Count, or the indexing throws.
                    var matchingFields = new List<int>();
                    foreach (var item in srcFields)
                        matchingFields.Add(0);
                    foreach (var item in trgFields)
                        matchingFields.Add(0);

                    foreach (var srcField in srcFields)
                    {
                        foreach (var trgField in trgFields.Where(m => m.ColumnName == srcField.ColumnName && m.ListUniqueId == srcField.ListUniqueId))
                        {
                            // The source and target ids are equal here, so each matching pair adds
                            // 2 to one slot. Example: source fields A(id 1), B(id 2) and target
                            // fields A(id 1), C(id 3) give counters [2,0,0,0].
                            matchingFields[srcField.ListUniqueId - 1]++;
                            matchingFields[trgField.ListUniqueId - 1]++;
                        }
                        // A source field with no target field of the same name and id becomes a
                        // source-only row with an empty target cell; in the example, B yields
                        // "Form / List / B".
                        if (!trgFields.Where(m => m.ColumnName == srcField.ColumnName && m.ListUniqueId == srcField.ListUniqueId).Any())
                        {
                            diffFormsAndFields.Add(true);
                            srcFormsAndFields.Add(string.Format("{0} / {1} / {2}", src.ListFormName, src.ListName, srcField.ColumnName));
                            trgFormsAndFields.Add(string.Empty);
                        }
                    }
                    foreach (var trgField in trgFields)
                    {
                        // A target field whose slot is still 0 had no source match. In the
                        // example, C (slot 2) becomes a target-only row labelled with the target
                        // site's form name, while A is skipped because its slot holds 2.
                        if (matchingFields[trgField.ListUniqueId - 1] == 0)
                        {
                            diffFormsAndFields.Add(true);
                            srcFormsAndFields.Add(string.Empty);
                            trgFormsAndFields.Add(string.Format("{0} / {1} / {2}", src.OtherSiteFormName, src.ListName, trgField.ColumnName));
                        }
                    }
                }
                // Turns the source form details into ListForm rows through the mapper; the lookups
                // below, for both source and target forms, search only these source-derived rows.
                var mapper = spDataMapperHelper.CreateListFormMapping();
                var reader = sourceFormDetails.CreateEntityContextReader();

                while (reader.Read())
                    spItemForms.Add(mapper(reader));
                // Each source form without a common entry (case-sensitive match) adds one source
                // row and one empty target row, with no difference flag. The label is "form / list
                // / name", where name comes from the first child row with a non-null
                // ListFormFieldId; when such rows exist, all their field ids follow after another
                // " / ".
                foreach (var form in sourceFormDetails)
                {
                    if (commonFormDetails.Where(m=>m.ListFormUrl == form.ListFormName && m.ListUrl == form.ListUrl).Any())
                        continue;
                    var spItemForm = spItemForms.Where(m => m.ListFormURL == form.ListFormName && m.ListURL == form.ListUrl).FirstOrDefault();
                    ListForm spItemProp = new ListForm();
                    var fieldIds = new List<string>();
                    if (spItemForm != null)
                    {
                        spItemProp = spItemForms.Where(m => m.ParentListFormId == spItemForm.ListFormId && m.ListFormFieldId != null).FirstOrDefault() ?? new ListForm();
                        fieldIds = spItemForms.Where(m => m.ParentListFormId == spItemForm.ListFormId && m.ListFormFieldId != null).Select(m=>m.ListFormFieldId.ToString()).ToList();
                    }
                    var newSrcFormName = string.Format("{0} / {1} / {2}", form.ListFormName, form.ListName, spItemProp.Name);
                    srcFormsAndFields.Add(fieldIds.Count > 0 ? string.Format("{0} / {1}", newSrcFormName, string.Join(", ", fieldIds)) : newSrcFormName);
                    trgFormsAndFields.Add(string.Empty);
                }

                // Mirrors the source loop for target forms, except that the common-form check
                // ignores letter case and the row goes to the target list, with an empty source
                // cell.
                foreach (var form in targetFormDetails)
                {
                    if (commonFormDetails.Where(m => m.ListFormUrl.ToLower() == form.ListFormName.ToLower() && m.ListUrl == form.ListUrl).Any())
                        continue;
                    var spItemForm = spItemForms.Where(m => m.ListFormURL == form.ListFormName && m.ListURL == form.ListUrl).FirstOrDefault();
                    ListForm spItemProp = new ListForm();
                    var fieldIds = new List<string>();
                    if (spItemForm != null)
                    {
                        spItemProp = spItemForms.Where(m => m.ParentListFormId == spItemForm.ListFormId && m.ListFormFieldId != null).FirstOrDefault() ?? new ListForm();
                        fieldIds = spItemForms.Where(m => m.ParentListFormId == spItemForm.ListFormId && m.ListFormFieldId != null).Select(m=>m.ListFormFieldId.ToString()).ToList();
                    }
                    var newTrgFormName = string.Format("{0} / {1} / {2}", form.ListFormName, form.ListName, spItemProp.Name);
                    trgFormsAndFields.Add(fieldIds.Count > 0 ? string.Format("{0} / {1}", newTrgFormName, string.Join(", ", fieldIds)) : newTrgFormName);
                    srcFormsAndFields.Add(string.Empty);
                }
            }
            try
            {
                exportActionHandle?.Invoke("Creating xlsx excel file");
                // The Sheet object is replaced after each sheet; its relationship id comes from
                // sheetId, and SheetId is passed as 0.
                var sheet = new Sheet { Id = $"rId{sheetId}", SheetId = 0 };
                // The package is written to outputFile when it is closed at the end.
                var spreadSheetDocument = SpreadsheetDocument.Create(outputFile, SpreadsheetDocumentType.Workbook);
                WorkbookPart workbookPart = spreadSheetDocument.AddWorkbookPart();
                workbookPart.Workbook = new Workbook();
                // Supplies the fixed names of the summary sheet and the two form-field sheets.
                var sheetModel = new Pelvera.SPInsight.Core.Models.SheetModel();

                if (exportOptions.HasOnlySummaryResult)
                {
                    exportActionHandle?.Invoke("Creating xlsx excel file \n Writing export summary sheet");
                    sheet.Name = sheetModel.SummaryResultSheetName;
                    // With the newer SDK, the helper gets the relationship id and the sheet name
                    // and builds the sheet itself; otherwise this method builds the Sheets
                    // collection and the stylesheet, and the helper gets the numeric sheetId.
                    if (isNewOpenXmlSdk)
                    {
                        spDataMapperHelper.AppendSummaryResultSheet(workbookPart, sheet.Id, sheet.Name, resultTable);
                    }
                    else
                    {
                        var sheets = new Sheets();
                        sheets.Append(sheet);

                        workbookPart.Workbook.Sheets = sheets;
                        // The styles part takes relationship id rId{sheetId + 3}, which is rId3
                        // here because sheetId is still 0.
                        WorkbookStylesPart workbookStylesPart = workbookPart.AddNewPart<WorkbookStylesPart>("rId" + (sheetId + 3).ToString());
                        workbookStylesPart.Stylesheet = new Stylesheet();
                        workbookStylesPart.Stylesheet.Fonts = new Fonts(
                                new Font(),
                                new Font(
                                    new Bold()
                                )
                            );
                        // The first two fills, none and gray125, are the ones the spreadsheet
                        // format reserves; the third, solid light gray, is the one a cell format
                        // actually uses.
                        workbookStylesPart.Stylesheet.Fills = new Fills(
                                new Fill(new PatternFill() { PatternType = PatternValues.None }),
                                new Fill(new PatternFill() { PatternType = PatternValues.Gray125 }),
                                new Fill(
                                    new PatternFill() { PatternType = PatternValues.Solid, ForegroundColor = new ForegroundColor { Rgb = new HexBinaryValue() { Value = "FFF0F0F0" } } })
                             );
                        workbookStylesPart.Stylesheet.Borders = new Borders(new Border());
                        // Cell format indexes: 0 is plain, 1 uses the bold font, and 2 uses the
                        // light gray fill with vertical centering.
                        workbookStylesPart.Stylesheet.CellFormats = new CellFormats(
                              new CellFormat() { FontId = 0 },
                              new CellFormat() { FontId = 1, FillId = 0, BorderId = 0, ApplyFill = true },
                              new CellFormat() { NumberFormatId = 0, FontId = 0, FillId = 2, BorderId = 0, ApplyFill = true, Alignment = new Alignment() { Vertical = new EnumValue<VerticalAlignmentValues>(VerticalAlignmentValues.Center) } });

                        spDataMapperHelper.AppendSummaryResultSheet(workbookPart, sheetId, resultTable);
                    }

                    // Reorders rows by the listed labels, finding the sheet by its lowercased
                    // name.
                    exportActionHandle?.Invoke("Creating xlsx excel file \n Sort summary sheet out of order rows");
                    package.SortSheet(spreadSheetDocument, $"{sheetModel.SummaryResultSheetName.ToLower()}", new List<string> { "Total No. of changes", "Created", "Deleted", "Modified" });

                    // Moves to a fresh Sheet and relationship id; in summary-only mode every later
                    // block is skipped.
                    sheetId++;
                    sheet = new Sheet { Id = $"rId{sheetId}", SheetId = 0 };
                }

                if (!exportOptions.HasOnlySummaryResult && commonFormDetails.Count > 0)
                {
                    exportActionHandle?.Invoke("Creating xlsx excel file \n Ordering the common forms");
                    // Distinct relies on the anonymous type's value equality, so entries with
                    // equal name, list, URL, other-site name and match count become one sheet.
                    // Sheets are ordered by target-side form name, descending.
                    var pageOrder = commonFormDetails.OrderByDescending(m => m.OtherSiteFormName).Select(q => new { ListFormName = q.ListFormName, ListName = q.ListName, ListUrl = q.ListUrl, OtherSiteFormName = q.OtherSiteFormName, ListFormUniqueId = q.ListFormUniqueId }).Distinct().ToArray();
                    var index = 0;
                    foreach (var pages in pageOrder)
                    {
                        index++;
                        var strIndex = "_" + index;
                        // Sheet names are capped at 31 characters, so the base name is cut to
                        // leave room for the index suffix. For index 12 the suffix "_12" has 3
                        // characters, so the base gets at most 28; the distinct suffixes keep
                        // sheet names apart when two forms share a name.
                        sheet.Name = Utils.Utils.GetValidSheetName($"{pages.ListFormName} {pages.ListName}", 31 - strIndex.Length) + strIndex;

                        exportActionHandle?.Invoke("Creating xlsx excel file \n Created sheet for " + pages.ListFormName);
                        // DisplayChangedItemFormFieldsOnly is passed to the writer as an int.
                        await WriteSheetAsync(spreadSheetDocument, workbookPart, sheet.Id, sheet.Name, pages.ListFormName, pages.ListUrl, pages.OtherSiteFormName, exportRows, (int)exportOptions.DisplayChangedItemFormFieldsOnly, cts);
                        exportActionHandle?.Invoke("Creating xlsx excel file \n Sort " + pages.ListFormName + " sheet out of order rows");
                        package.SortSheet(spreadSheetDocument, sheet.Name, new List<string> { "Total No. of changes", "Created", "Deleted", "Modified" });
                        sheetId++;
                        sheet = new Sheet { Id = $"rId{sheetId}", SheetId = 0 };
                    }
                }

                // The condition checks only the source list. These two sorts run before the
                // form-field sheets are appended, keyed on the first and second result column
                // names.
                if (!exportOptions.HasOnlySummaryResult && srcFormsAndFields.Count > 0)
                {
                    package.SortSheet(spreadSheetDocument, sheetModel.FormFieldOnlyInSitenameSheetName, new List<string> { resultTable.Columns[0].ColumnName });
                    package.SortSheet(spreadSheetDocument, sheetModel.FormFieldOnlyInOtherSitenameSheetName, new List<string> { resultTable.Columns[1].ColumnName });
                    sheetId++;
                    // The source-site sheet takes the next relationship id and its fixed name.
                    sheet = new Sheet { Id = $"rId{sheetId}", SheetId = 0, Name = sheetModel.FormFieldOnlyInSitenameSheetName };

                    exportActionHandle?.Invoke("Creating xlsx excel file \n Writing the form fields in source site sheet");
                    if (isNewOpenXmlSdk)
                    {
                        // The final flag is true for the source-site sheet and false for the
                        // target-site sheet below, and both sheets share the same difference-flag
                        // list.
                        spDataMapperHelper.AppendFormDetailsInCsvAndXlsxSheet(workbookPart, sheet.Id, resultTable, srcFormsAndFields, diffFormsAndFields, true);
                    }
                    else
                    {
                        // Reuses the Sheets collection if one already exists, so sheets added
                        // earlier stay listed.
                        var sheets = workbookPart.Workbook.Sheets != null ? workbookPart.Workbook.Sheets : new Sheets();
                        sheets.Append(sheet);

                        workbookPart.Workbook.Sheets = sheets;

                        spDataMapperHelper.AppendFormDetailsInCsvAndXlsxSheet(workbookPart, sheetId, resultTable, srcFormsAndFields, diffFormsAndFields, true);
                    }

                    exportActionHandle?.Invoke("Creating xlsx excel file \n Sort " + sheetModel.FormFieldOnlyInSitenameSheetName + " sheet out of order rows");
                    package.SortSheet(spreadSheetDocument, sheet.Name, new List<string> { "Total No. of changes", "Created", "Deleted", "Modified" });

                    sheetId++;
                    sheet = new Sheet { Id = $"rId{sheetId}", SheetId = 0, Name = sheetModel.FormFieldOnlyInOtherSitenameSheetName };

                    exportActionHandle?.Invoke("Creating xlsx excel file \n Writing the form fields in target site sheet");
                    if (isNewOpenXmlSdk)
                    {
                        spDataMapperHelper.AppendFormDetailsInCsvAndXlsxSheet(workbookPart, sheet.Id, resultTable, trgFormsAndFields, diffFormsAndFields, false);
                    }
                    else
                    {
                        // Sheets is non-null here because the source-site branch above assigned
                        // it.
                        workbookPart.Workbook.Sheets.Append(sheet);

                        spDataMapperHelper.AppendFormDetailsInCsvAndXlsxSheet(workbookPart, sheetId, resultTable, trgFormsAndFields, diffFormsAndFields, false);
                    }

                    exportActionHandle?.Invoke("Creating xlsx excel file \n Sort " + sheetModel.FormFieldOnlyInOtherSitenameSheetName + " sheet out of order rows");
                    package.SortSheet(spreadSheetDocument, sheet.Name, new List<string> { "Total No. of changes", "Created", "Deleted", "Modified" });
                }
                exportActionHandle?.Invoke("Creating xlsx excel file \n Saving excel file");
                // Closing saves the package to outputFile.
                spreadSheetDocument.Close();

                // 0 is the only value this method returns.
                return 0;
            }
            catch (Exception)
            {
                // Rethrows with the original stack trace.
                throw;
            }
        }
    }
}
