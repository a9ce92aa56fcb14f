/*
 * Builds the two list-comparison worksheets of the export from the stored comparison data. One
 * async method gathers every source list, its targeted lists and every target list without a
 * source into one flat list of view models. It then walks the distinct parent site URLs twice. The
 * first pass writes one summary block per site to "Lists and Libraries" with a Same, Different or
 * Details condition. The second pass looks up the matching List rows and writes one detail block
 * per site to "List and Library Details". Each pass opens its sheet with
 * UpdateCompareDifferentSheet and appends later blocks with UpdateCompareSameSheet, and
 * CompareHyperlinks then ties the two sheets together.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.Data.Entity;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Writes the summary sheet at sheetId and the details sheet at sheetId + 1. The token cts
        /// is only handed on to the sheet writers, so the method itself does not stop between sites
        /// when it is cancelled.
        /// </summary>
        public async Task<int> CreateComparisonContentChanges(CancellationToken cts, int sheetId)
        {
            // One context serves both passes and the hyperlink step, and it is disposed when the
            // method returns, so every query must finish inside this block.
            using (SharePointContext context = new SharePointContext(connectionString))
            {
                var Results = new List<CompareListViewModel>();
                // Sources are read untracked. Each one yields a view model with IsSource set,
                // followed directly by one view model per entry in its TargetedLists, so a source
                // and its targets sit next to each other in Results.
                List<CompareSourceList> sourceList = await context.SourceLists.AsNoTracking().ToListAsync();
                foreach (CompareSourceList s in sourceList)
                {
                    var vmSource = new CompareListViewModel();
                    vmSource.Url = s.Url;
                    vmSource.Title = s.Title;
                    vmSource.Id = s.ListId;
                    vmSource.UniqueId = s.ListUniqueId;
                    vmSource.ParentWebUrl = s.ParentWebUrl;
                    vmSource.JobId = s.jobId;
                    vmSource.ImageUrl = s.ImageUrl;
                    vmSource.IsSource = true;
                    Results.Add(vmSource);
                    // When TargetedLists is null, the source is added on its own.
                    if (s.TargetedLists != null)
                    {
                        foreach (var l in s.TargetedLists.ToList())
                        {
                            var vm = new CompareListViewModel();
                            vm.Url = l.Url;
                            vm.Title = l.Title;
                            vm.Id = l.ListId;
                            vm.JobId = l.jobId;
                            vm.UniqueId = l.ListUniqueId;
                            vm.Difference = l.Difference;
                            vm.Flag = l.Flag;
                            vm.ParentWebUrl = l.ParentWebUrl;
                            vm.ImageUrl = l.ImageUrl;
                            vm.IsSource = false;
                            Results.Add(vm);
                        }
                    }
                }
                // Target lists with no SourceList are not reached through any source above, so
                // they are added here as stand-alone targets.
                List<CompareTargetList> targetList = await context.TargetLists.AsNoTracking().Where(m => m.SourceList == null).ToListAsync();
                foreach (var t in targetList)
                {
                    var vm = new CompareListViewModel();
                    vm.Url = t.Url;
                    vm.Title = t.Title;
                    vm.Id = t.ListId;
                    vm.JobId = t.jobId;
                    vm.UniqueId = t.ListUniqueId;
                    vm.Difference = t.Difference;
                    vm.Flag = t.Flag;
                    vm.ParentWebUrl = t.ParentWebUrl;
                    vm.ImageUrl = t.ImageUrl;
                    vm.IsSource = false;
                    Results.Add(vm);
                }

                // Each distinct parent site URL becomes one block on each sheet. The first non-empty URL in
                // this list is written through UpdateCompareDifferentSheet, and every later URL
                // through UpdateCompareSameSheet, for both sheets.
                var items = Results.Select(m => m.ParentWebUrl).Distinct().AsEnumerable().ToList();
                // firstUrl skips null and empty URLs, so a site with a real URL still opens the
                // sheet even when an empty URL comes first in items. If every URL is empty,
                // firstUrl is null and neither pass writes anything.
                var firstUrl = items.FirstOrDefault(x => !string.IsNullOrEmpty(x));
                foreach (var u in items)
                {
                    var item = new
                    {
                        Url = u
                    };
                    // Entries with a null or empty ParentWebUrl are left out of both sheets.
                    if (item.Url != "" && item.Url != null)
                    {
                        List<string> conditions = new List<string>();
                        // Any URL taken from items matches at least one entry, so IsSourceCheck
                        // holds one or two flags. A count of one means the site has only sources
                        // or only targets, and element 0 tells which.
                        List<bool> IsSourceCheck = Results.Where(m => m.ParentWebUrl == item.Url).Select(m => m.IsSource).Distinct().ToList();
                        // modified follows the order of Results and is taken before any
                        // placeholder is added. Index 1 is therefore the second real entry of the
                        // site, which is the first target when the site's entries start with a
                        // source and its targeted lists.
                        List<string> modified = Results.ToList().Where(m => m.ParentWebUrl == item.Url).AsEnumerable().Select(m => m.Difference).ToList();
                        List<CompareListViewModel> values = Results.Where(m => m.ParentWebUrl == item.Url).ToList();
                        if (values.Count > 0)
                        {
                            List<CompareListViewModel> valuesCheck = new List<CompareListViewModel>();
                            CompareListViewModel vm = new CompareListViewModel();
                            // When a site has only target entries, an empty view model is put
                            // first to fill the source position, followed by every target entry.
                            if(IsSourceCheck.Count <=1)
                            {
                                if(IsSourceCheck[0] == false)
                                {
                                    valuesCheck.Add(vm);
                                    valuesCheck.AddRange(values);
                                    values = valuesCheck;
                                }
                            }
                            // With more than one entry, the Difference of the second entry
                            // decides the condition. A null value gives "Same". With only one
                            // entry the condition is "Details".
                            if (modified.Count > 1)
                            {
                                if (modified[1] != null)
                                {
                                    // Example: a Difference of "Title,Url" splits into two parts,
                                    // so count is 2 and the condition becomes "Different".
                                    int count = (modified[1].Split(',')).ToArray().Count();
                                    if (count > 0)
                                    {
                                        conditions.Add("Different");
                                    }
                                    else
                                    {
                                        conditions.Add("Same");
                                    }
                                }
                                else
                                {
                                    conditions.Add("Same");
                                }
                            }
                            else
                            {
                                conditions.Add("Details");
                            }
                            // The two calls differ only in the method and in the argument after
                            // the rows: SheetType.ListComparison for the first block and 1 for
                            // later ones. Both receive the same conditions and true.
                            if (item.Url == firstUrl)
                            {
                                // OrderBy is stable, and the default string ordering puts null
                                // before any string, so a placeholder inserted first with a null
                                // ImageUrl stays at the top. A row without a Title shows its
                                // Difference both as the title and in CompareDifferent, while a
                                // titled row gets an empty CompareDifferent. The progress callback
                                // is passed only when indicator is set.
                                UpdateCompareDifferentSheet("Lists and Libraries", sheetId, values.OrderBy(m => m.ImageUrl).Select(m => new
                                {
                                    Title = (m.Title != null ? m.Title : m.Difference),
                                    Url = m.ImageUrl,
                                    CompareDifferent = (m.Title != null ? "" : m.Difference)
                                }).AsEnumerable(), SheetType.ListComparison, indicator != null ? new Action<string>(message => Completed(message)) : null, cts, conditions, true);
                            }
                            else
                            {
                                // Later sites are appended to the same sheet with the same row
                                // mapping.
                                UpdateCompareSameSheet("Lists and Libraries", sheetId, values.OrderBy(m => m.ImageUrl).Select(m => new
                                {
                                    Title = (m.Title != null ? m.Title : m.Difference),
                                    Url = m.ImageUrl,
                                    CompareDifferent = (m.Title != null ? "" : m.Difference)
                                }).AsEnumerable(), 1, indicator != null ? new Action<string>(message => Completed(message)) : null, cts, conditions, true);
                            }
                        }
                    }
                }
                // The details sheet takes the next id, which is also the value this method
                // returns.
                sheetId += 1;
                // detailsStarted does in this pass what the firstUrl check does above. Both pick
                // the first non-empty URL in items, so the two sheets begin with the same site.
                bool detailsStarted = false;
                foreach (var u in items)
                {
                    var item = new
                    {
                        Url = u
                    };
                    if (item.Url != "" && item.Url != null)
                    {
                        List<bool> IsSourceCheck = Results.Where(m => m.ParentWebUrl == item.Url).Select(m => m.IsSource).Distinct().ToList();
                        // The site's distinct UniqueId values, taken from sources and targets
                        // alike, select its rows from the Lists table. A UniqueId shared by
                        // several entries is queried only once.
                        List<int> contentTypeUniqueId = Results.Where(m => m.ParentWebUrl == item.Url).Select(m => m.UniqueId).Distinct().ToList();
                        // Entity Framework translates the Contains call into a query over the
                        // collected ids. The rows are sorted by id below, so the order they arrive
                        // in does not matter.
                        List<List> Details = await context.Lists.Where(m => contentTypeUniqueId.Contains(m.uniqueId)).ToListAsync();
                        // A site whose UniqueIds match no List row still gets a blank detail
                        // block, so the blocks stay in step with the summary blocks that
                        // CompareHyperlinks links by position.
                        if (Details.Count == 0)
                            Details.Add(new List());
                        if (Details.Count > 0)
                        {
                            List<List> valuesCheck = new List<List>();
                            List vm = new List();
                            // This mirrors the target-only handling on the summary sheet. An empty
                            // List is put first, and every matched row follows it.
                            if (IsSourceCheck.Count <= 1)
                            {
                                // When the blank-row fallback has already run for a target-only
                                // site, the list ends up holding two empty List objects, both with
                                // id 0.
                                if (IsSourceCheck[0] == false)
                                {
                                    valuesCheck.Add(vm);
                                    valuesCheck.AddRange(Details);
                                    Details = valuesCheck;
                                }
                            }
                            if (!detailsStarted)
                            {
                                detailsStarted = true;
                                // Rows are sorted by id, and an empty List has id 0, so a
                                // placeholder sorts before any row with a positive id. Missing
                                // values become text: a null title names the viewUrl, and a null
                                // mediaUrl or an id of 0 names the url. For an empty List these
                                // come out as "" is missing from destination., because
                                // concatenating null gives an empty string. Numeric and flag
                                // fields are copied as they are, and this block passes values null
                                // and isChange false where the summary pass passes conditions and
                                // true.
                                UpdateCompareDifferentSheet("List and Library Details", sheetId, Details.OrderBy(m => m.id).Select(m => new ListViewModel
                                {
                                    Id = m.listUniqueId,
                                    ListViewUrl = m.viewUrl,
                                    Title = (m.title != null ? m.title : "\"" + m.viewUrl + "\" is missing from destination."),
                                    Url = (m.mediaUrl != null ? m.mediaUrl : "\"" + m.url + "\" is missing from destination."),//URL
                                    CompareChecked = "",
                                    CompareId = (m.id != 0 ? m.id.ToString() : "\"" + m.url + "\" is missing from destination."),
                                    CompareItems = m.itemsCount,
                                    CompareItemsChange = m.itemsChange,
                                    CompareDiscussions = m.discussionsCount,
                                    CompareDiscussionsChange = m.discussionsChange,
                                    CompareItemsPermissions = m.itemPermissions,
                                    CompareParentInheritance = m.isUniqueRoleAssignments,
                                    CompareDescription = m.description,
                                    CompareColumns = m.columnsChange,
                                    CompareTotalColumns = m.totalColumns,
                                    CompareContentTypes = m.contentTypes,
                                    CompareTotalContentTypes = m.totalContentTypes,
                                    CompareOrder = m.orderNumber,
                                    CompareWorkflow = m.workflow,
                                    CompareVersionHistory = m.versionHistory,
                                    CompareDraft = m.draftItemsCount,
                                    CompareDraftChange = m.draftItemsChange,
                                    CompareMinor = m.minorItemsCount,
                                    CompareMinorChange = m.minorItemsChange,
                                    CompareMajor = m.majorItemsCount,
                                    CompareMajorChange = m.majorItemsChange,
                                    CompareDraftSecurity = m.draftItemsSecurity,
                                    CompareContentApproval = m.contentApproval,
                                    CompareTemplate = m.template,
                                    CompareCategory = m.category
                                }), SheetType.ListComparison, indicator != null ? new Action<string>(message => Completed(message)) : null, cts, values: null, isChange: false);
                            }
                            else
                            {
                                // Later sites are appended with the same mapping. The argument
                                // after the rows is 3 here, where the summary pass uses 1.
                                UpdateCompareSameSheet("List and Library Details", sheetId, Details.OrderBy(m => m.id).Select(m => new ListViewModel
                                {
                                    Id = m.listUniqueId,
                                    ListViewUrl = m.viewUrl,
                                    Title = (m.title != null ? m.title : "\"" + m.viewUrl + "\" is missing from destination."),
                                    Url = (m.mediaUrl != null ? m.mediaUrl : "\"" + m.url + "\" is missing from destination."),//URL
                                    CompareChecked = "",
                                    CompareId = (m.id != 0 ? m.id.ToString() : "\"" + m.url + "\" is missing from destination."),
                                    CompareItems = m.itemsCount,
                                    CompareItemsChange = m.itemsChange,
                                    CompareDiscussions = m.discussionsCount,
                                    CompareDiscussionsChange = m.discussionsChange,
                                    CompareItemsPermissions = m.itemPermissions,
                                    CompareParentInheritance = m.isUniqueRoleAssignments,
                                    CompareDescription = m.description,
                                    CompareColumns = m.columnsChange,
                                    CompareTotalColumns = m.totalColumns,
                                    CompareContentTypes = m.contentTypes,
                                    CompareTotalContentTypes = m.totalContentTypes,
                                    CompareOrder = m.orderNumber,
                                    CompareWorkflow = m.workflow,
                                    CompareVersionHistory = m.versionHistory,
                                    CompareDraft = m.draftItemsCount,
                                    CompareDraftChange = m.draftItemsChange,
                                    CompareMinor = m.minorItemsCount,
                                    CompareMinorChange = m.minorItemsChange,
                                    CompareMajor = m.majorItemsCount,
                                    CompareMajorChange = m.majorItemsChange,
                                    CompareDraftSecurity = m.draftItemsSecurity,
                                    CompareContentApproval = m.contentApproval,
                                    CompareTemplate = m.template,
                                    CompareCategory = m.category
                                }), 3, indicator != null ? new Action<string>(message => Completed(message)) : null, cts, values: null, isChange: false);
                            }
                        }
                    }
                }
                // This runs after both sheets are complete, because it links summary blocks to
                // detail blocks by position. It is called even when no site had a URL.
                CompareHyperlinks("Lists and Libraries", "List and Library Details");
            }
            // Callers get the details sheet's id, one more than the sheetId passed in; for
            // example, 4 in gives 5 back.
            return sheetId;
        }
	}
}
