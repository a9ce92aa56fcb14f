/*
 * Builds an export workbook for one crawl job by reading stored webs and their child items from
 * the database and writing them out as sheets. RecordExport takes one of two paths depending on
 * the exporter's IsContainer flag. The container path takes the non-root webs that share a Site
 * value with the parent web. The other path takes the web matched by uniqueId, followed by
 * whatever this.webs holds after WebsList runs. Both paths then gather per-web and per-list rows
 * into view-model lists, fill the exporter's shared summary and statistics dictionaries, and write
 * the Summary page. After that they append one sheet per non-empty collection at increasing sheet
 * indexes, reporting progress through the optional indicator.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;
using static Pelvera.SPInsight.Core.Exporting.XlsxExportModels;
using DT = DocumentFormat.OpenXml.Spreadsheet;
using System.Security.Cryptography;
using System.Threading.Tasks;
using System.Threading;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        private partial class SiteExportJob
        {
            /// <summary>
            /// Writes the whole export for this job. The token is checked only once, on entry;
            /// after that it is only passed on to the exporter's sheet-writing calls, so stopping
            /// part-way depends on them. The only await is CreateSummaryPage in the single-web
            /// path. Every other path runs synchronously, and its returned task is already complete
            /// when the method returns.
            /// </summary>
            public async Task RecordExport(CancellationToken cts)
            {
                // If the token is already cancelled on entry, nothing is written and neither
                // shared dictionary is touched.
                if (cts.IsCancellationRequested)
                    return;

                // The container path scopes the export by the parent web's Site Guid. The other
                // path scopes it by the selected web plus the contents of this.webs.
                if (this.exporter.IsContainer)
                {
                    // The Summary page is written before any appended sheet, and appended sheets
                    // start at index 2. Each sheet actually written advances the index by one, and
                    // skipped collections leave no gap. For example, with no site features but
                    // some site columns, Sites goes to 2 and Site Columns goes to 3.
                    var appendSheetIndex = 2;
                    string siteId;
                    string listId;

                    // Takes the Site value of the web whose uniqueId equals the exporter's
                    // parentUniqueId, not that web's own ID. This Guid is what the next query uses
                    // to pick sibling webs.
                    Guid ParentWebId = (from a in this.exporter.DatabaseContext.Webs.AsNoTracking()
                                        where a.uniqueId == this.exporter.parentUniqueId
                                        select a.Site).FirstOrDefault();


                    // Keeps webs of this job in that site whose IsRootWeb text equals "False", so
                    // the comparison is against the stored string rather than a bool. Because of
                    // AsEnumerable, webs stays a deferred query: each Count(), ToList(),
                    // FirstOrDefault() and Select over it below runs the query against the
                    // database again.
                    IEnumerable<Web> webs = (from s in this.exporter.DatabaseContext.Webs.AsNoTracking()
                                             where s.JobId == this.exporter.jobId
                                             && s.Site == ParentWebId
                                             && s.IsRootWeb == "False"
                                             select s).AsEnumerable();

                    // Site-level accumulators, gathered across all selected webs. After both
                    // loops, each one's count decides whether its statistics entry and its sheet
                    // are produced.
                    List<FeatureViewModel> siteFeatures = new List<FeatureViewModel>();
                    List<FieldViewModel> siteColumns = new List<FieldViewModel>();
                    List<GroupViewModel> siteGropus = new List<GroupViewModel>();
                    List<ContentTypeViewModel> siteContentTypes = new List<ContentTypeViewModel>();
                    // Web part rows are matched through a navigation property named web in lower
                    // case, unlike the other site-level types, which use Web.
                    List<WebPartsViewModel> siteWebParts = new List<WebPartsViewModel>();

                    // Holds List entities rather than view models, because the Lists sheet is
                    // built by an explicit projection and the list IDs drive the second loop. For
                    // each web, the whole Lists set is read into memory and the JobId and
                    // ParentWebId filter runs after AsEnumerable. ParentWebId is converted with
                    // Convert.ToString so it can be compared with siteId.
                    List<List> lists = new List<List>();
                    // Both the loop bound and the indexer re-run the webs query. With three webs,
                    // the loop runs it four times for Count() and three times for ToList().
                    for (int i = 0; i < webs.Count(); i++)
                    {
                        // siteId is the web's ID as a string. Every child query in this pass
                        // compares it with the related web's ID inside the current job.
                        siteId = webs.ToList()[i].ID.ToString();

                        // The JobId condition limits rows to this export's job, and the ID
                        // condition limits them to the current web. The Select runs in memory
                        // after AsEnumerable, so Map is an ordinary method call and never part of
                        // the database query.
                        siteFeatures.AddRange((from m in this.exporter.DatabaseContext.SiteFeatures.AsNoTracking()
                                               where m.Web.JobId == this.exporter.jobId && m.Web.ID == siteId
                                               select m).AsEnumerable().Select(m => {
                                                    var vm = new FeatureViewModel();
                                                    // Each row gets a new empty view model that Map
                                                    // fills from the entity. The view models, not the
                                                    // entities, are what the sheet writers receive.
                                                    Map(m, vm);
                                                    return vm;
                                                     }).ToList());

                        // Site Columns
                        siteColumns.AddRange((from m in this.exporter.DatabaseContext.SiteColumns.AsNoTracking()
                                                       where m.Web.JobId == this.exporter.jobId && m.Web.ID == siteId
                                                       select m).AsEnumerable().Select(m => {
                                  var vm = new FieldViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Site Groups
                        siteGropus.AddRange((from m in this.exporter.DatabaseContext.Groups.AsNoTracking()
                                             where m.Web.JobId == this.exporter.jobId && m.Web.ID == siteId
                                             select m).AsEnumerable().Select(m => {
                                                  var vm = new GroupViewModel();
                                                  Map(m, vm);
                                                  return vm;
                                              }).ToList());

                        // Site Content Types
                        siteContentTypes.AddRange((from m in this.exporter.DatabaseContext.SiteContentTypes.AsNoTracking()
                                                   where m.Web.JobId == this.exporter.jobId && m.Web.ID == siteId
                                                   select m).AsEnumerable().Select(m => {
                                  var vm = new ContentTypeViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());


                        // WPs
                        siteWebParts.AddRange((from m in this.exporter.DatabaseContext.WebParts.AsNoTracking()
                                               where m.web.JobId == this.exporter.jobId && m.web.ID == siteId
                                               select m).AsEnumerable().Select(m => {
                                  var vm = new WebPartsViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get List of Lists
                        lists.AddRange((from m in this.exporter.DatabaseContext.Lists.AsNoTracking()
                                        select m).AsEnumerable().Where(m => m.JobId == this.exporter.jobId && Convert.ToString(m.ParentWebId) == siteId));
                    }

                    // List-level accumulators, filled by a second pass over lists once every
                    // selected web has added its lists.
                    List<ContentTypeViewModel> listContentTypes = new List<ContentTypeViewModel>();
                    List<FieldViewModel> listColumns = new List<FieldViewModel>();
                    List<EventReceiverViewModel> listEventRecievers = new List<EventReceiverViewModel>();
                    List<ListViewViewModel> listViews = new List<ListViewViewModel>();
                    List<WorkflowAssociationViewModel> workFlows = new List<WorkflowAssociationViewModel>();
                    List<UserCustomActionViewModel> customActions = new List<UserCustomActionViewModel>();
                    List<ListFormViewModel> listForms = new List<ListFormViewModel>();

                    // This loop runs once per entry in lists. For each entry, it collects seven
                    // list-level item types keyed by the list ID and the job.
                    for (int i = 0; i < lists.Count; i++)
                    {

                        // listId is used as-is, with no ToString, and each of the seven queries
                        // compares it directly with the child row's List.ID.
                        listId = lists.ToList()[i].ID;

                        // Get Content Types
                        listContentTypes.AddRange((from m in this.exporter.DatabaseContext.ListContentTypes.AsNoTracking()
                                                   where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                                   select m).AsEnumerable().Select(m => {
                                  var vm = new ContentTypeViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get columns
                        listColumns.AddRange((from m in this.exporter.DatabaseContext.ListColumns.AsNoTracking()
                                              where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                              select m).AsEnumerable().Select(m => {
                                  var vm = new FieldViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get Event recievers
                        listEventRecievers.AddRange((from m in this.exporter.DatabaseContext.EventReceivers.AsNoTracking()
                                                     where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                                     select m).AsEnumerable().Select(m => {
                                  var vm = new EventReceiverViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get list views
                        listViews.AddRange((from m in this.exporter.DatabaseContext.ListViews.AsNoTracking()
                                            where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                            select m).AsEnumerable().Select(m => {
                                  var vm = new ListViewViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get workflows
                        workFlows.AddRange((from m in this.exporter.DatabaseContext.WorkflowAssociations.AsNoTracking()
                                            where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                            select m).AsEnumerable().Select(m => {
                                  var vm = new WorkflowAssociationViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get customActions
                        customActions.AddRange((from m in this.exporter.DatabaseContext.UserCustomActions.AsNoTracking()
                                                where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                                select m).AsEnumerable().Select(m => {
                                  var vm = new UserCustomActionViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get list forms
                        listForms.AddRange((from m in this.exporter.DatabaseContext.ListForms.AsNoTracking()
                                            where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                            select m).AsEnumerable().Select(m => {
                                  var vm = new ListFormViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                    }

                    // Dictionary.Add throws if a key is already present. Both dictionaries must
                    // therefore be empty when this method starts, so it can run only once per
                    // exporter. If webs is empty, FirstOrDefault returns null and the URL is left
                    // empty.
                    this.exporter.summarydictionary.Add("Site URL", webs.FirstOrDefault()?.Url ?? string.Empty);
                    // The fixed "Statistics" entry with value 0 is always added. The per-type
                    // counts that follow are added only for collections with rows, so a type with
                    // no rows gets no entry at all.
                    this.exporter.statisticsdictionary.Add("Statistics", 0);

                    // Here the Sites count is recorded only when there is more than one web. With
                    // three webs the entry holds 3; with one web there is no Sites entry, although
                    // the Sites sheet is still written below.
                    if (webs.Count() > 1)
                    {
                        // The key is the display value that sptreeNodedictionary pairs with the
                        // node type, found by a linear scan. Each Add uses a different node type,
                        // so the keys stay distinct only as long as those display values differ
                        // from one another.
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.Sites).FirstOrDefault().Value, webs.Count());
                    }

                    // Each block that follows applies the same rule: a collection's count goes in
                    // under its node type's display value only when the collection holds at least
                    // one row.
                    if (siteFeatures.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.Features).FirstOrDefault().Value, siteFeatures.Count);
                    }
                    if (siteColumns.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.SiteColumns).FirstOrDefault().Value, siteColumns.Count);
                    }
                    if (siteGropus.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.Groups).FirstOrDefault().Value, siteGropus.Count);
                    }
                    if (siteContentTypes.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.SiteContentTypes).FirstOrDefault().Value, siteContentTypes.Count);
                    }
                    if (siteWebParts.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.WebParts).FirstOrDefault().Value, siteWebParts.Count);
                    }
                    // lists is counted as entities, meaning the number of List rows matched across
                    // all selected webs.
                    if (lists.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.Lists).FirstOrDefault().Value, lists.Count);
                    }
                    if (listContentTypes.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.ListContentTypes).FirstOrDefault().Value, listContentTypes.Count);
                    }
                    if (listColumns.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.ListColumns).FirstOrDefault().Value, listColumns.Count);
                    }
                    if (listEventRecievers.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.EventRecievers).FirstOrDefault().Value, listEventRecievers.Count);
                    }
                    if (listViews.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.ListViews).FirstOrDefault().Value, listViews.Count);
                    }
                    if (workFlows.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.WorkflowAssocaitions).FirstOrDefault().Value, workFlows.Count);
                    }
                    if (customActions.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.UserCustomActions).FirstOrDefault().Value, customActions.Count);
                    }
                    if (listForms.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.ListForms).FirstOrDefault().Value, listForms.Count);
                    }

                    // Writes the Summary page from both dictionaries, passing null as the data
                    // argument and WebViewModel as the type argument. Every statistics entry has
                    // already been added by this point, and this call comes before any sheet is
                    // appended at index 2 or later.
                    this.exporter.CreateExcelDocument<WebViewModel>("Summary", null, this.exporter.statisticsdictionary, this.exporter.summarydictionary, (m) => { this.exporter.indicator?.Action(m); }, cts);
                    this.exporter.indicator?.Action("Summary Page Added");
                    // Progress uses fixed milestones: 10 after Summary, 20 after Sites, values
                    // from 50 to 95 as later sheets are written, and 100 at the end. Blocks that
                    // write nothing skip their milestone, so the bar can jump; for example, with
                    // no features or site columns it goes from 20 straight to 60.
                    this.exporter.indicator?.OverallProgressValue(10);

                    // The Sites sheet is always written on this path. The Select is lazy, so Map
                    // runs for each web as the writer enumerates the sequence, and that
                    // enumeration runs the webs query again.
                    this.exporter.UpdateExcelDifferentSheet("Sites", webs.Select(web => {
                        var vm = new WebViewModel();
                        Map(web, vm);
                        return vm;
                    }), appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });

                    this.exporter.indicator?.Action("Sites Added");
                    this.exporter.indicator?.OverallProgressValue(20);
                    // Moves past the Sites sheet, so the first optional sheet lands at index 3.
                    appendSheetIndex++;

                    if (siteFeatures.Count > 0)
                    {

                        // Each optional sheet follows the same order: write at the current index,
                        // advance the index, then report progress.
                        this.exporter.UpdateExcelDifferentSheet("Site Features", siteFeatures, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                        this.exporter.indicator?.OverallProgressValue(50);
                        this.exporter.indicator?.Action("Site Features Added");
                    }
                    if (siteColumns.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("Site Columns", siteColumns, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                        this.exporter.indicator?.OverallProgressValue(55);
                        this.exporter.indicator?.Action("Site Columns Added");
                    }
                    if (siteGropus.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("Groups", siteGropus, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                    }
                    // The 60 milestone and the "Groups Added" message are reported whether or not
                    // a Groups sheet was written.
                    this.exporter.indicator?.OverallProgressValue(60);
                    this.exporter.indicator?.Action("Groups Added");
                    if (siteContentTypes.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("Site Content Types", siteContentTypes, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                    }
                    if (siteWebParts.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("Web Parts", siteWebParts, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                    }
                    // The 70 milestone and its message follow both the content type block and the
                    // web part block, and they are reported even when neither sheet was written.
                    this.exporter.indicator?.OverallProgressValue(70);
                    this.exporter.indicator?.Action("Site Content Types Added");

                    if (lists.Count > 0)
                    {
                        // Lists are projected field by field into ListViewModel instead of going
                        // through Map. A List property appears on the sheet only if it is assigned
                        // here, and the other path has its own copy of this field list.
                        this.exporter.UpdateExcelDifferentSheet("Lists and Libraries", lists.Select(
                              l => new ListViewModel
                              {
                                  ID = l.ID,
                                  DefaultDisplayFormUrl = l.DefaultDisplayFormUrl,
                                  DefaultEditFormUrl = l.DefaultEditFormUrl,
                                  DefaultNewFormUrl = l.DefaultNewFormUrl,
                                  Description = l.Description,
                                  Direction = l.Direction,
                                  EnableAttachments = l.EnableAttachments,
                                  EnableFolderCreation = l.EnableFolderCreation,
                                  EnableMinorVersions = l.EnableMinorVersions,
                                  EnableVersioning = l.EnableVersioning,
                                  EntityTypeName = l.EntityTypeName,
                                  ExcludeFromOfflineClient = l.ExcludeFromOfflineClient,
                                  HasUniqueRoleAssignments = l.HasUniqueRoleAssignments,
                                  Hidden = l.Hidden,
                                  ID2 = l.ID2,
                                  ImagesUrl = l.ImagesUrl,
                                  ListItemEntityTypeFullName = l.ListItemEntityTypeFullName,
                                  MajorVersionLimit = l.MajorVersionLimit,
                                  MinorVersionLimit = l.MinorVersionLimit,
                                  Name = l.Name,
                                  ParentWebId = l.ParentWebId,
                                  ParentWebUrl = l.ParentWebUrl,
                                  ParserDisabled = l.ParserDisabled,
                                  Right = l.Right,
                                  RootFolderUrl = l.RootFolderUrl,
                                  SchemaXml = l.SchemaXml,
                                  ServerTemplateCanCreateFolders = l.ServerTemplateCanCreateFolders,
                                  TemplateFeatureID = l.TemplateFeatureID,
                                  Title = l.Title
                              }), appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                        // The 75 milestone is reported only when the Lists sheet was written; with
                        // no lists the bar stays at 70 until a later block reports.
                        this.exporter.indicator?.OverallProgressValue(75);
                        this.exporter.indicator?.Action("Lists Added");

                    }
                    if (listContentTypes.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("List Content Types", listContentTypes, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                        this.exporter.indicator?.OverallProgressValue(80);
                        this.exporter.indicator?.Action("Lists Content Types Added");
                    }
                    if (listColumns.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("List Columns", listColumns, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                        this.exporter.indicator?.OverallProgressValue(85);
                        this.exporter.indicator?.Action("Lists Columns Added");
                    }
                    // The event receiver, view, workflow and custom action sheets report no
                    // milestone of their own. The bar keeps its last value until List Forms
                    // reports 95 or the end reports 100.
                    if (listEventRecievers.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("List Event Recievers", listEventRecievers, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                    }
                    if (listViews.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("List Views", listViews, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                    }
                    if (workFlows.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("Workflow Associations", workFlows, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                    }
                    if (customActions.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("User Customer Actions", customActions, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                    }
                    if (listForms.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("List Forms", listForms, appendSheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        appendSheetIndex++;
                        // The 95 milestone depends on List Forms having rows; if it has none, the
                        // next value reported is 100.
                        this.exporter.indicator?.OverallProgressValue(95);
                        this.exporter.indicator?.Action("Lists Forms Added");
                    }


                    // The 100 milestone and "Export Completed" are reported unconditionally, once
                    // every sheet call has returned.
                    this.exporter.indicator?.OverallProgressValue(100);
                    this.exporter.indicator?.Action("Export Completed");

                }
                else
                {
                    // Uses the same numbering as the container path, with one difference: when
                    // there is a single web, its details go on the Summary page and no Sites sheet
                    // is appended. The first optional sheet then lands at index 2; for example,
                    // Site Features at 2 and Groups at 3.
                    var SheetIndex = 2;
                    string siteId;
                    string listId;

                    // Here ParentWebId is the selected web's own ID string, found through the
                    // exporter's uniqueId. The container path uses a Site Guid instead.
                    string ParentWebId = (from a in this.exporter.DatabaseContext.Webs.AsNoTracking()
                                          where a.uniqueId == this.exporter.uniqueId
                                          select a.ID).FirstOrDefault();

                    // Loads every web of this job into memory. Since webs is reassigned just
                    // below, this list affects the rest of the method only through what WebsList
                    // does with it.
                    List<Web> webs = (from s in this.exporter.DatabaseContext.Webs.AsNoTracking()
                                      where s.JobId == this.exporter.jobId
                                      select s).AsEnumerable().ToList();
                    // Must come before the append of this.webs below, because that append reads
                    // this.webs as it stands after this call.
                    this.WebsList(webs, ParentWebId);

                    // Get Webs
                    webs = (from s in this.exporter.DatabaseContext.Webs.AsNoTracking()
                            where s.JobId == this.exporter.jobId
                            && s.uniqueId == this.exporter.uniqueId
                            select s).AsEnumerable().ToList();


                    // The matched web comes first and the entries of this.webs follow, so the URL
                    // and the single-web check below see the matched web at index 0. A web present
                    // in both would appear twice, and its items would be gathered and counted
                    // twice.
                    webs.AddRange(this.webs);

                    List<FeatureViewModel> siteFeatures = new List<FeatureViewModel>();
                    List<FieldViewModel> siteColumns = new List<FieldViewModel>();
                    List<GroupViewModel> siteGropus = new List<GroupViewModel>();
                    List<ContentTypeViewModel> siteContentTypes = new List<ContentTypeViewModel>();
                    List<WebPartsViewModel> siteWebParts = new List<WebPartsViewModel>();

                    List<List> lists = new List<List>();
                    // webs is a materialised List here, so Count() reads memory rather than the
                    // database; ToList() still copies it on each pass before indexing.
                    for (int i = 0; i < webs.Count(); i++)
                    {
                        siteId = webs.ToList()[i].ID.ToString();

                        siteFeatures.AddRange((from m in this.exporter.DatabaseContext.SiteFeatures.AsNoTracking()
                                               where m.Web.JobId == this.exporter.jobId && m.Web.ID == siteId
                                               select m).AsEnumerable().Select(m => {
                                  var vm = new FeatureViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Site Columns
                        siteColumns.AddRange((from m in this.exporter.DatabaseContext.SiteColumns.AsNoTracking()
                                              where m.Web.JobId == this.exporter.jobId && m.Web.ID == siteId
                                              select m).AsEnumerable().Select(m => {
                                  var vm = new FieldViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Site Groups
                        siteGropus.AddRange((from m in this.exporter.DatabaseContext.Groups.AsNoTracking()
                                             where m.Web.JobId == this.exporter.jobId && m.Web.ID == siteId
                                             select m).AsEnumerable().Select(m => {
                                  var vm = new GroupViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());


                        // Site Content Types
                        siteContentTypes.AddRange((from m in this.exporter.DatabaseContext.SiteContentTypes.AsNoTracking()
                                                   where m.Web.JobId == this.exporter.jobId && m.Web.ID == siteId
                                                   select m).AsEnumerable().Select(m => {
                                  var vm = new ContentTypeViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());


                        // WPs
                        siteWebParts.AddRange((from m in this.exporter.DatabaseContext.WebParts.AsNoTracking()
                                               where m.web.JobId == this.exporter.jobId && m.web.ID == siteId
                                               select m).AsEnumerable().Select(m => {
                                  var vm = new WebPartsViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get List of Lists
                        lists.AddRange((from m in this.exporter.DatabaseContext.Lists.AsNoTracking()
                                        select m).AsEnumerable().Where(m => m.JobId == this.exporter.jobId && Convert.ToString(m.ParentWebId) == siteId));
                    }

                    List<ContentTypeViewModel> listContentTypes = new List<ContentTypeViewModel>();
                    List<FieldViewModel> listColumns = new List<FieldViewModel>();
                    List<EventReceiverViewModel> listEventRecievers = new List<EventReceiverViewModel>();
                    List<ListViewViewModel> listViews = new List<ListViewViewModel>();
                    List<WorkflowAssociationViewModel> workFlows = new List<WorkflowAssociationViewModel>();
                    List<UserCustomActionViewModel> customActions = new List<UserCustomActionViewModel>();
                    List<ListFormViewModel> listForms = new List<ListFormViewModel>();

                    // Same per-list pass as on the container path. Each list adds its rows of the
                    // seven list-level types to the accumulators.
                    for (int i = 0; i < lists.Count; i++)
                    {

                        listId = lists.ToList()[i].ID;

                        // Get Content Types
                        listContentTypes.AddRange((from m in this.exporter.DatabaseContext.ListContentTypes.AsNoTracking()
                                                   where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                                   select m).AsEnumerable().Select(m => {
                                  var vm = new ContentTypeViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get columns
                        listColumns.AddRange((from m in this.exporter.DatabaseContext.ListColumns.AsNoTracking()
                                              where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                              select m).AsEnumerable().Select(m => {
                                  var vm = new FieldViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get Event recievers
                        listEventRecievers.AddRange((from m in this.exporter.DatabaseContext.EventReceivers.AsNoTracking()
                                                     where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                                     select m).AsEnumerable().Select(m => {
                                  var vm = new EventReceiverViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get list views
                        listViews.AddRange((from m in this.exporter.DatabaseContext.ListViews.AsNoTracking()
                                            where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                            select m).AsEnumerable().Select(m => {
                                  var vm = new ListViewViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get workflows
                        workFlows.AddRange((from m in this.exporter.DatabaseContext.WorkflowAssociations.AsNoTracking()
                                            where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                            select m).AsEnumerable().Select(m => {
                                  var vm = new WorkflowAssociationViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get customActions
                        customActions.AddRange((from m in this.exporter.DatabaseContext.UserCustomActions.AsNoTracking()
                                                where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                                select m).AsEnumerable().Select(m => {
                                  var vm = new UserCustomActionViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());

                        // Get list forms
                        listForms.AddRange((from m in this.exporter.DatabaseContext.ListForms.AsNoTracking()
                                            where m.List.JobId == this.exporter.jobId && m.List.ID == listId
                                            select m).AsEnumerable().Select(m => {
                                  var vm = new ListFormViewModel();
                                  Map(m, vm);
                                  return vm;
                              }).ToList());
                    }

                    // Site URL is taken from the first web, which is the web matched by uniqueId
                    // whenever that query found it, because it was placed ahead of this.webs.
                    this.exporter.summarydictionary.Add("Site URL", webs.FirstOrDefault().Url);
                    this.exporter.statisticsdictionary.Add("Statistics", 0);
                    // The Sites count is added for zero webs or for more than one, which is every
                    // case except exactly one. A single web is shown on the Summary page itself
                    // instead.
                    if (webs.Count() <= 0 || webs.Count() > 1)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.Sites).FirstOrDefault().Value, webs.Count());
                    }

                    if (siteFeatures.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.Features).FirstOrDefault().Value, siteFeatures.Count);
                    }
                    if (siteColumns.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.SiteColumns).FirstOrDefault().Value, siteColumns.Count);
                    }
                    if (siteGropus.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.Groups).FirstOrDefault().Value, siteGropus.Count);
                    }
                    if (siteContentTypes.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.SiteContentTypes).FirstOrDefault().Value, siteContentTypes.Count);
                    }
                    if (siteWebParts.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.WebParts).FirstOrDefault().Value, siteWebParts.Count);
                    }
                    if (lists.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.Lists).FirstOrDefault().Value, lists.Count);
                    }
                    if (listContentTypes.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.ListContentTypes).FirstOrDefault().Value, listContentTypes.Count);
                    }
                    if (listColumns.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.ListColumns).FirstOrDefault().Value, listColumns.Count);
                    }
                    if (listEventRecievers.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.EventRecievers).FirstOrDefault().Value, listEventRecievers.Count);
                    }
                    // ListViews is added without a count check, so its entry can hold 0 here. The
                    // other types are added only when they have rows.
                    this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.ListViews).FirstOrDefault().Value, listViews.Count);
                    if (workFlows.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.WorkflowAssocaitions).FirstOrDefault().Value, workFlows.Count);
                    }
                    if (customActions.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.UserCustomActions).FirstOrDefault().Value, customActions.Count);
                    }
                    if (listForms.Count > 0)
                    {
                        this.exporter.statisticsdictionary.Add(this.exporter.sptreeNodedictionary.Where(n => n.Key == SPTreeNodeType.ListForms).FirstOrDefault().Value, listForms.Count);
                    }
                    // With exactly one web, the Summary page is built from that web's details
                    // together with the dictionaries, no Sites sheet follows, and SheetIndex stays
                    // at 2. Otherwise the sequence matches the container path: Summary from the
                    // dictionaries, then Sites at index 2.
                    if (webs.Count() > 0 && webs.Count() <= 1)
                    {
                        // Create Excel
                        var dt = this.exporter.GenerateTransposedTable<WebViewModel>(webs.Select(web => {
                            var vm = new WebViewModel();
                            Map(web, vm);
                            return vm;
                        }).ToList());

                        // CreateDataReader returns a forward-only reader over the table's rows, in
                        // table order.
                        var dr = dt.CreateDataReader();

                        // Awaited, unlike every other writer in this method, so this is the only
                        // point where the method can yield before its task completes.
                        await this.exporter.CreateSummaryPage("Summary", dr, this.exporter.statisticsdictionary, this.exporter.summarydictionary, cts, (m) => { this.exporter.indicator?.Action(m); });
                        this.exporter.indicator?.Action("Sites Added");
                        this.exporter.indicator?.OverallProgressValue(10);
                    }
                    else
                    {
                        // Reached whenever webs does not hold exactly one entry. It writes a
                        // Summary page with null data and then a separate Sites sheet.
                        this.exporter.CreateExcelDocument<WebViewModel>("Summary", null, this.exporter.statisticsdictionary, this.exporter.summarydictionary, (m) => { this.exporter.indicator?.Action(m); }, cts);
                        this.exporter.indicator?.Action("Summary Page Added");
                        this.exporter.indicator?.OverallProgressValue(10);

                        this.exporter.UpdateExcelDifferentSheet("Sites", webs.Select(web => {
                            var vm = new WebViewModel();
                            Map(web, vm);
                            return vm;
                        }), SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });

                        this.exporter.indicator?.Action("Sites Added");
                        this.exporter.indicator?.OverallProgressValue(20);
                        // Moves past the Sites sheet, so in this case the first optional sheet
                        // goes to index 3 instead of 2.
                        SheetIndex++;
                    }
                    if (siteFeatures.Count > 0)
                    {

                        // From here on, both sub-paths write the same optional sheets, in the same
                        // order and with the same milestones as the container path.
                        this.exporter.UpdateExcelDifferentSheet("Site Features", siteFeatures, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                        this.exporter.indicator?.OverallProgressValue(50);
                        this.exporter.indicator?.Action("Site Features Added");
                    }
                    if (siteColumns.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("Site Columns", siteColumns, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                        this.exporter.indicator?.OverallProgressValue(55);
                        this.exporter.indicator?.Action("Site Columns Added");
                    }
                    if (siteGropus.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("Groups", siteGropus, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                    }
                    // As on the container path, 60 and "Groups Added" are reported whether or not
                    // the Groups block wrote anything.
                    this.exporter.indicator?.OverallProgressValue(60);
                    this.exporter.indicator?.Action("Groups Added");
                    if (siteContentTypes.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("Site Content Types", siteContentTypes, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                    }
                    if (siteWebParts.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("Web Parts", siteWebParts, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                    }
                    this.exporter.indicator?.OverallProgressValue(70);
                    this.exporter.indicator?.Action("Site Content Types Added");
                    if (lists.Count > 0)
                    {
                        // Same explicit field list as on the container path; a column must be
                        // added to both for the Lists sheets of the two paths to match.
                        this.exporter.UpdateExcelDifferentSheet("Lists and Libraries", lists.Select(
                            l => new ListViewModel
                            {
                                ID = l.ID,
                                DefaultDisplayFormUrl = l.DefaultDisplayFormUrl,
                                DefaultEditFormUrl = l.DefaultEditFormUrl,
                                DefaultNewFormUrl = l.DefaultNewFormUrl,
                                Description = l.Description,
                                Direction = l.Direction,
                                EnableAttachments = l.EnableAttachments,
                                EnableFolderCreation = l.EnableFolderCreation,
                                EnableMinorVersions = l.EnableMinorVersions,
                                EnableVersioning = l.EnableVersioning,
                                EntityTypeName = l.EntityTypeName,
                                ExcludeFromOfflineClient = l.ExcludeFromOfflineClient,
                                HasUniqueRoleAssignments = l.HasUniqueRoleAssignments,
                                Hidden = l.Hidden,
                                ID2 = l.ID2,
                                ImagesUrl = l.ImagesUrl,
                                ListItemEntityTypeFullName = l.ListItemEntityTypeFullName,
                                MajorVersionLimit = l.MajorVersionLimit,
                                MinorVersionLimit = l.MinorVersionLimit,
                                Name = l.Name,
                                ParentWebId = l.ParentWebId,
                                ParentWebUrl = l.ParentWebUrl,
                                ParserDisabled = l.ParserDisabled,
                                Right = l.Right,
                                RootFolderUrl = l.RootFolderUrl,
                                SchemaXml = l.SchemaXml,
                                ServerTemplateCanCreateFolders = l.ServerTemplateCanCreateFolders,
                                TemplateFeatureID = l.TemplateFeatureID,
                                Title = l.Title
                            }), SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                        this.exporter.indicator?.OverallProgressValue(75);
                        this.exporter.indicator?.Action("Lists Added");
                    }
                    if (listContentTypes.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("List Content Types", listContentTypes, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                        this.exporter.indicator?.OverallProgressValue(80);
                        this.exporter.indicator?.Action("Lists Content Types Added");
                    }
                    if (listColumns.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("List Columns", listColumns, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                        this.exporter.indicator?.OverallProgressValue(85);
                        this.exporter.indicator?.Action("Lists Columns Added");
                    }
                    if (listEventRecievers.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("List Event Recievers", listEventRecievers, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                    }
                    if (listViews.Count > 0)
                    {
                        // The List Views sheet is still written only when there is at least one
                        // view, even though its statistics entry above is added even at 0.
                        this.exporter.UpdateExcelDifferentSheet("List Views", listViews, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                    }
                    if (workFlows.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("Workflow Associations", workFlows, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                    }
                    if (customActions.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("User Customer Actions", customActions, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                    }
                    if (listForms.Count > 0)
                    {
                        this.exporter.UpdateExcelDifferentSheet("List Forms", listForms, SheetIndex, cts, (m) => { this.exporter.indicator?.Action(m); });
                        SheetIndex++;
                        this.exporter.indicator?.OverallProgressValue(95);
                        this.exporter.indicator?.Action("Lists Forms Added");
                    }
                    // Final milestone, reported after all sheet calls regardless of how many
                    // optional sheets were written.
                    this.exporter.indicator?.OverallProgressValue(100);
                    this.exporter.indicator?.Action("Export Completed");
                }
            }
        }
    }
}
