/*
 * Builds the two list-template comparison sheets of the workbook export. listTemplateToExport
 * reads source templates with their matched targets, plus targets that have no source, into one
 * flat list of CompareListTemplateViewModel rows tagged by IsSource. It then walks that list
 * twice, grouped by server-relative URL and template name. The first pass writes the "List
 * Templates" summary sheet, and the second, on the next sheet id, writes "List Template Details"
 * from AllListTemplates rows. In each pass the first group written creates the sheet and later
 * groups append to it, and at the end CompareHyperlinks links the two sheets.
 */
using System.Data.SqlClient;
using System.Data.Entity;
using System.Collections.Generic;
using System.Linq;
using System.Drawing.Drawing2D;
using System;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using System.Threading;
using System.Threading.Tasks;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {

        #region Functionality to list template

        /// <summary>
        /// Writes the summary on sheetId and the details on sheetId + 1, and returns the latter.
        /// The cancellation token and the optional indicator wrapper are passed to every sheet
        /// writer call.
        /// </summary>
        public async Task<int> listTemplateToExport(int sheetId, CancellationToken cts)
        {
            // The context must stay open until the detail pass ends, because that pass queries
            // AllListTemplates inside its loops.
            using (SharePointContext db = new SharePointContext(this.connectionString))
            {
                // AsNoTracking loads the whole source table into memory as read-only entities.
                var sourceValues = await db.SourceSiteListTemplates.AsNoTracking().ToListAsync();
                List<CompareListTemplateViewModel> compareListTemplateViewModels = new List<CompareListTemplateViewModel>();
                // Each source row is added directly followed by its targeted rows, so within a
                // URL/name group a source comes before its matches. Source rows carry JobId but
                // leave Flag and Difference unset.
                foreach (var s in sourceValues)
                {
                    CompareListTemplateViewModel compareList = new CompareListTemplateViewModel();
                    compareList.SiteId = s.SiteId;
                    compareList.ServerRelativeUrl = s.ServerRelativeUrl;
                    compareList.ListTemplateUniqueId = s.ListTemplateUniqueId;
                    compareList.ListTemplateName = s.ListTemplateName;
                    compareList.Url = s.Url;
                    compareList.JobId = s.jobId;
                    compareList.IsSource = true;
                    compareListTemplateViewModels.Add(compareList);
                    // A null navigation collection is skipped. ToList takes a snapshot before
                    // iterating.
                    if (s.TargetedListTemplates != null)
                    {
                        foreach (var t in s.TargetedListTemplates.ToList())
                        {
                            CompareListTemplateViewModel compareListUsers = new CompareListTemplateViewModel();
                            compareListUsers.SiteId = t.SiteId;
                            compareListUsers.ServerRelativeUrl = t.ServerRelativeUrl;
                            compareListUsers.ListTemplateUniqueId = t.ListTemplateUniqueId;
                            compareListUsers.ListTemplateName = t.ListTemplateName;
                            compareListUsers.Url = t.Url;
                            compareListUsers.Flag = t.Flag;
                            compareListUsers.Difference = t.Difference;
                            compareListUsers.IsSource = false;
                            compareListTemplateViewModels.Add(compareListUsers);
                        }
                    }
                }
                // Only targets whose SourceListTemplate is null are read here, meaning those not
                // attached to any source row.
                var targetValues = await db.TargetSiteListTemplates.AsNoTracking().Where(m => m.SourceListTemplate == null).ToListAsync();
                foreach (var s in targetValues)
                {
                    CompareListTemplateViewModel compareList = new CompareListTemplateViewModel();
                    compareList.SiteId = s.SiteId;
                    compareList.ServerRelativeUrl = s.ServerRelativeUrl;
                    compareList.ListTemplateUniqueId = s.ListTemplateUniqueId;
                    compareList.ListTemplateName = s.ListTemplateName;
                    compareList.Url = s.Url;
                    compareList.Flag = s.Flag;
                    compareList.Difference = s.Difference;
                    compareList.IsSource = false;
                    compareListTemplateViewModels.Add(compareList);
                }
                // Reassigned per URL in both passes, so it holds no state between groups.
                List<string> ListTemplateNameArray = new List<string>();
                bool summaryCreated = false;
                // The distinct URL list is computed once and shared by both passes, so both sheets
                // visit the groups in the same order.
                var serverRelativeUrlArray = compareListTemplateViewModels.Select(m => m.ServerRelativeUrl).Distinct().ToList();
                foreach (var serverRelativeUrl in serverRelativeUrlArray)
                {
                    // Rows with a null URL are skipped here and in the detail pass, so they appear
                    // on neither sheet.
                    if (serverRelativeUrl != null)
                    {
                        ListTemplateNameArray = compareListTemplateViewModels.Where(m => m.ServerRelativeUrl == serverRelativeUrl).Select(m => m.ListTemplateName).Distinct().ToList();
                        foreach (var ListTemplateName in ListTemplateNameArray)
                        {
                            // Null or empty template names are skipped, and their rows are written
                            // to neither sheet.
                            if (ListTemplateName != null && ListTemplateName != "")
                            {
                                var details = new List<string>();
                                // The lookups here match on both ServerRelativeUrl and
                                // ListTemplateName. Templates with the same name under different
                                // URLs are therefore written as separate entries.
                                List<bool> IsSourceArray = compareListTemplateViewModels.Where(m => m.ServerRelativeUrl == serverRelativeUrl && m.ListTemplateName == ListTemplateName).Select(m => m.IsSource).Distinct().ToList();
                                // Owner holds the Url of each matching row in list order: for a
                                // source group, the source first and then its targets.
                                List<string> Owner = compareListTemplateViewModels.ToList().Where(m => m.ServerRelativeUrl == serverRelativeUrl && m.ListTemplateName == ListTemplateName).AsEnumerable().Select(m => m.Url).ToList();
                                // Each row maps to a CompareViewModel with its Url in Source and
                                // its Difference in Target. Source rows leave Target unset because
                                // their Difference was never copied.
                                var values = compareListTemplateViewModels.ToList().Where(m => m.ServerRelativeUrl == serverRelativeUrl && m.ListTemplateName == ListTemplateName).AsEnumerable().Select(m => new CompareViewModel
                                {
                                    Url = m.ServerRelativeUrl,
                                    ListTemplateName = m.ListTemplateName,
                                    Source = m.Url,
                                    Target = m.Difference
                                }).ToList();

                                // The name came from these same rows, so values has at least one
                                // entry, and so does IsSourceArray, which makes the [0] access
                                // below reach a real element.
                                if (values.Count > 0)
                                {
                                    var arrayList = new List<CompareViewModel>();
                                    var demoModel = new CompareViewModel();
                                    // IsSourceArray holds at most the values true and false. When
                                    // it is just [false], the group has only target rows, so a
                                    // blank model is put first and only values[0] is kept. For
                                    // example, target rows A and B with no source become [blank,
                                    // A].
                                    if (IsSourceArray.Count <= 1 && !IsSourceArray[0])
                                    {
                                        arrayList.Add(demoModel);
                                        arrayList.Add(values[0]);
                                        values = arrayList;
                                    }

                                    // A second row in the group decides between "Different" and
                                    // "Same", with a null Url giving "Same". A group with a single
                                    // row gets "Details". The one string in details is handed to
                                    // the sheet writer with the group's rows.
                                    if (Owner.Count > 1)
                                    {
                                        if (Owner[1] != null)
                                        {
                                            int oType = Owner[1].Split(',').ToArray().Count();
                                            if (oType > 0)
                                            {
                                                details.Add("Different");
                                            }
                                            else
                                            {
                                                details.Add("Same");
                                            }
                                        }
                                        else
                                        {
                                            details.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        details.Add("Details");
                                    }
                                    // The first template written creates the sheet with its
                                    // header; every later template is appended to the same
                                    // sheet.
                                    if (!summaryCreated)
                                    {
                                        summaryCreated = true;
                                        // The lambda forwards progress messages to this.indicator
                                        // only when one is set. Otherwise null is passed so the
                                        // writer gets no callback. The creating call uses
                                        // SheetType.ThreeValues.
                                        UpdateCompareDifferentSheet<CompareViewModel>("List Templates", sheetId, values, SheetType.ThreeValues, (indicator != null ? ((message) => { this.indicator(message); }) : (Action<string>)null), cts, details, true);
                                    }
                                    else
                                    {
                                        // Appended summary groups pass the layout as the int value
                                        // of SheetType.TwoValues rather than the enum.
                                        UpdateCompareSameSheet<CompareViewModel>("List Templates", sheetId, values, (int)SheetType.TwoValues, (indicator != null ? ((message) => { this.indicator(message); }) : (Action<string>)null), cts, details, true);
                                    }
                                }
                            }
                        }
                    }
                }
                // The details sheet takes the next id, even when no summary group was written.
                sheetId++;
                bool detailCreated = false;
                foreach (var serverRelativeUrl in serverRelativeUrlArray)
                {
                    if (serverRelativeUrl != null)
                    {
                        ListTemplateNameArray = compareListTemplateViewModels.Where(m => m.ServerRelativeUrl == serverRelativeUrl).Select(m => m.ListTemplateName).Distinct().ToList();
                        foreach (var ListTemplateName in ListTemplateNameArray)
                        {
                            if (ListTemplateName != null && ListTemplateName != "")
                            {
                                // This is the same IsSource check as the summary pass. It is never
                                // empty because the name came from these rows.
                                var isSourceArray = compareListTemplateViewModels.Where(m => m.ServerRelativeUrl == serverRelativeUrl && m.ListTemplateName == ListTemplateName).Select(m => m.IsSource).Distinct().ToList();
                                // As in the summary pass, the ids here are filtered by both URL
                                // and name, so only that URL's templates are pulled from
                                // AllListTemplates.
                                var ListTemplateUniqueId = compareListTemplateViewModels.Where(m => m.ServerRelativeUrl == serverRelativeUrl && m.ListTemplateName == ListTemplateName).Select(m => m.ListTemplateUniqueId).Distinct().ToList();
                                // One database query runs per URL/name pair, matching uniqueId
                                // against the group's ListTemplateUniqueId values through
                                // Contains.
                                var allListTemplates = await db.AllListTemplates.AsNoTracking().Where(m => ListTemplateUniqueId.Contains(m.uniqueId)).ToListAsync();
                                if (allListTemplates.Count > 0)
                                {
                                    var arrayList = new List<AllListTemplate>();
                                    var demoModel = new AllListTemplate();
                                    // This is the same padding as the summary pass: a target-only
                                    // group gets a blank AllListTemplate first and keeps only its
                                    // first matching detail row.
                                    if (isSourceArray.Count <= 1 && !isSourceArray[0])
                                    {
                                        arrayList.Add(demoModel);
                                        arrayList.Add(allListTemplates[0]);
                                        allListTemplates = arrayList;
                                    }
                                    // The detail sheet is created by the first URL/name pair that
                                    // has matching rows. Every later pair is appended through
                                    // UpdateCompareSameSheet.
                                    if (!detailCreated)
                                    {
                                        detailCreated = true;
                                        // Each entity is mapped to AllListTemplateViewModel
                                        // through ModelTypeConversion inside the Select. Unlike
                                        // the summary call, details is null and the flag is false.
                                        UpdateCompareDifferentSheet<AllListTemplateViewModel>("List Template Details", sheetId, allListTemplates.Select(m => ModelTypeConversion<AllListTemplate, AllListTemplateViewModel>(m)), SheetType.ThreeValues, (indicator != null ? ((message) => { this.indicator(message); }) : (Action<string>)null), cts, null, false, null);
                                    }
                                    else
                                    {
                                        // Appended detail groups use SheetType.ManyValues, whereas
                                        // appended summary groups use TwoValues.
                                        UpdateCompareSameSheet<AllListTemplateViewModel>("List Template Details", sheetId, allListTemplates.Select(m => ModelTypeConversion<AllListTemplate, AllListTemplateViewModel>(m)), (int)SheetType.ManyValues, (indicator != null ? ((message) => { this.indicator(message); }) : (Action<string>)null), cts, null, false, null);
                                    }
                                }
                            }
                        }
                    }
                }
                // Runs only after both passes have written their rows, and links the summary sheet
                // to the details sheet by name.
                CompareHyperlinks("List Templates", "List Template Details");
                // This is the details sheet id, one more than the id passed in.
                return sheetId;
            }
        }

        #endregion
    }
}
