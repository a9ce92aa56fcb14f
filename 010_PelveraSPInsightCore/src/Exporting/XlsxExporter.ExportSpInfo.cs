/*
 * Writes the list configuration stored for one job into an Excel workbook, in one of two modes
 * chosen by IsContainer. Container mode gathers every list under the web found by parentUniqueId,
 * and the other mode takes the lists matching uniqueId. For each list it loads content types,
 * columns, event receivers, views, workflow associations, user custom actions and forms, maps them
 * to view models, and records per-category counts in statisticsdictionary under labels looked up
 * in sptreeNodedictionary. It then writes a summary sheet from those counts, followed by one
 * worksheet per non-empty category, advancing rowPosition after each sheet and reporting progress
 * through indicator. The counts must all be recorded before the summary is built, because the
 * summary reads statisticsdictionary.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using System.Linq;
using System.Threading;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.Data.Entity;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// The token is checked once at entry and then passed to each sheet writer, so any later
        /// cancellation is left to those calls. The container branch contains no await, so it runs
        /// to completion on the calling thread.
        /// </summary>
        public async Task ExportSpInfo(CancellationToken cts)
        {
            // Returning here happens before any query runs or any statistics entry is added, so a
            // call that is already cancelled leaves statisticsdictionary and the workbook
            // untouched.
            if (cts.IsCancellationRequested)
                return;

            // Both branches collect the same categories the same way. They differ in how the lists
            // are selected and in where the list details end up: a Lists sheet in container mode,
            // or the summary page otherwise.
            if (IsContainer)
            {
                // This is the position handed to the first category sheet. It grows by one after
                // each sheet that is written, so a container with lists, content types and columns
                // ends at 5.
                int rowPosition = 2;

                //get lists per container
                var ParentWebId = ((SPInsightOT)dbContext).Webs.AsNoTracking().Where(a => a.uniqueId == parentUniqueId).Select(m => m.ID).FirstOrDefault();

                // Selects the lists in this job whose ParentWebID equals the web ID resolved
                // above. If no web matched parentUniqueId, ParentWebId holds its type's default
                // value and the filter compares against that. The query is deferred, so every
                // Count() or ToList() call on listDetails below runs it against the database
                // again.
                var listDetails = ((SPInsightOT)dbContext).Lists.AsNoTracking().Where(s => s.JobId == jobId && s.ParentWebID == ParentWebId).AsEnumerable();

                // These accumulators are filled across all lists in the loop. Their counts decide
                // both the statistics entries and which sheets get written.
                List<ContentTypeViewModel> listContentType = new List<ContentTypeViewModel>();
                List<FieldViewModel> listColumn = new List<FieldViewModel>();
                List<EventReceiverViewModel> listEventReceivers = new List<EventReceiverViewModel>();
                List<ListViewViewModel> listViews = new List<ListViewViewModel>();
                List<WorkflowAssociationViewModel> workflowAssociation = new List<WorkflowAssociationViewModel>();
                List<UserCustomActionViewModel> userCustomAction = new List<UserCustomActionViewModel>();
                // Forms are kept as data-model entities here and are only projected to
                // ListFormViewModel when their sheet is written. The other categories are mapped
                // to view models as they are loaded.
                List<Models.DataModels.ListForm> listForms = new List<Models.DataModels.ListForm>();

                // The child-query lambdas capture listId. AddRange enumerates each query
                // immediately, so each query uses the current list's ID before the next iteration
                // reassigns it.
                string listId;

                // Walks the lists by position. Both the Count() in this condition and the ToList()
                // below evaluate listDetails afresh on every pass.
                for (int iter = 0; iter < listDetails.Count(); iter++)
                {
                    // Materializes the list query and takes the entry at position iter to get its
                    // ID for the child filters.
                    listId = listDetails.ToList()[iter].ID;


                    // Fetches the content types whose owning list is in this job and has this ID.
                    // AsEnumerable makes the following Select run in memory over the fetched rows,
                    // copying each field into a ContentTypeViewModel and keeping the List
                    // navigation reference.
                    listContentType.AddRange(((SPInsightOT)dbContext).ListContentTypes.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                              m => new ContentTypeViewModel
                              {
                                  ContentTypeId = m.ContentTypeId,
                                  Name = m.Name,
                                  Description = m.Description,
                                  Group = m.Group,
                                  FormTemplateRegistered = m.FormTemplateRegistered,
                                  Hidden = m.Hidden,
                                  ParentContentTypeId = m.ParentContentTypeId,
                                  Sealed = m.Sealed,
                                  Scope = m.Scope,
                                  List = m.List
                              }));

                    // Uses the same job-and-list filter for columns. Each FieldViewModel carries
                    // the List reference along with the column's settings, so columns from every
                    // list in the container land in one combined collection.
                    listColumn.AddRange(((SPInsightOT)dbContext).ListColumns.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                       m => new FieldViewModel
                       {
                           AllowMultipleValues = m.AllowMultipleValues,
                           AutoIndex = m.AutoIndex,
                           Choices = m.Choices,
                           Description = m.Description,
                           EnforceUniqueValues = m.EnforceUniqueValues,
                           Filterable = m.Filterable,
                           FreeFormEntry = m.FreeFormEntry,
                           FromBaseType = m.FromBaseType,
                           Group = m.Group,
                           Hidden = m.Hidden,
                           Indexed = m.Indexed,
                           InternalName = m.InternalName,
                           IsDependentLookup = m.IsDependentLookup,
                           IsHTML = m.IsHTML,
                           Lookup = m.Lookup,
                           ParentFieldId = m.ParentFieldId,
                           ReadOnly = m.ReadOnly,
                           Required = m.Required,
                           RichText = m.RichText,
                           Sealed = m.Sealed,
                           Sortable = m.Sortable,
                           Type = m.Type,
                           List = m.List
                       }));

                    // Loads the event receivers attached to this list and copies them field by
                    // field into EventReceiverViewModel.
                    listEventReceivers.AddRange(((SPInsightOT)dbContext).EventReceivers.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                       m => new EventReceiverViewModel
                       {
                           Assembly = m.Assembly,
                           CanCancel = m.CanCancel,
                           Class = m.Class,
                           Data = m.Data,
                           HostId = m.HostId,
                           HostType = m.HostType,
                           ReceiverId = m.ReceiverId,
                           ReceiverOrder = m.ReceiverOrder,
                           SequenceNumber = m.SequenceNumber,
                           Synchronization = m.Synchronization,
                           List = m.List
                       }));

                    // Loads the views of this list. ID here is the view's own ID, not the list's.
                    listViews.AddRange(((SPInsightOT)dbContext).ListViews.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                       m => new ListViewViewModel
                       {
                           Aggregations = m.Aggregations,
                           ContentTypeID = m.ContentTypeID,
                           DefaultView = m.DefaultView,
                           DefaultViewForContentType = m.DefaultViewForContentType,
                           EditorModified = m.EditorModified,
                           Hidden = m.Hidden,
                           ID = m.ID,
                           InlineEditing = m.InlineEditing,
                           IsCustom = m.IsCustom,
                           ModeratedView = m.ModeratedView,
                           MultipleEditing = m.MultipleEditing,
                           OrderedView = m.OrderedView,
                           PageRenderType = m.PageRenderType,
                           PersonalView = m.PersonalView,
                           ReadOnlyView = m.ReadOnlyView,
                           ReadOnlyViewContentTypeID = m.ReadOnlyViewContentTypeID,
                           RowLimit = m.RowLimit,
                           ScopeType = m.ScopeType,
                           StyleID = m.StyleID,
                           TabularView = m.TabularView,
                           TabularViewContentTypeID = m.TabularViewContentTypeID,
                           Threaded = m.Threaded,
                           ViewType = m.ViewType,
                           ViewWebParts = m.ViewWebParts,
                           RequiresClientIntegration = m.RequiresClientIntegration,
                           List = m.List
                       }));

                    // Besides the copied fields, ListName is filled from the List's Title during
                    // the in-memory projection, which reads the navigation property of each
                    // fetched association.
                    workflowAssociation.AddRange(((SPInsightOT)dbContext).WorkflowAssociations.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                       m => new WorkflowAssociationViewModel
                       {
                           BaseTemplate = m.BaseTemplate,
                           BaseTemplateName = m.BaseTemplateName,
                           Hidden = m.Hidden,
                           ID = m.ID,
                           ListId = m.ListId,
                           ContentTypeId = m.ContentTypeId,
                           HistoryListId = m.HistoryListId,
                           IsCrossSiteAssociation = m.IsCrossSiteAssociation,
                           StatusNameOnTop = m.StatusNameOnTop,
                           StatusNameOnTopURL = m.StatusNameOnTopURL,
                           N2010IPFSURL = m.N2010IPFSURL,
                           Modified = m.Modified,
                           Name = m.Name,
                           TaskListId = m.TaskListId,
                           Upgraded = m.Upgraded,
                           ListName = m.List.Title,
                           List = m.List
                       }));

                    // Loads the user custom actions attached to this list, with the List reference
                    // kept alongside the copied fields.
                    userCustomAction.AddRange(((SPInsightOT)dbContext).UserCustomActions.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                       m => new UserCustomActionViewModel
                       {
                           ControlAssembly = m.ControlAssembly,
                           ControlClass = m.ControlClass,
                           CustomActionDescription = m.CustomActionDescription,
                           DescriptionResource = m.DescriptionResource,
                           Group = m.Group,
                           GroupResource = m.GroupResource,
                           URL = m.URL,
                           ImageURL = m.ImageURL,
                           Location = m.Location,
                           Name = m.Name,
                           RegistrationId = m.RegistrationId,
                           RegistrationType = m.RegistrationType,
                           Rights = m.Rights,
                           Scope = m.Scope,
                           Sequence = m.Sequence,
                           Title = m.Title,
                           TitleResource = m.TitleResource,
                           VersionOfUserCustomAction = m.VersionOfUserCustomAction,
                           List = m.List
                       }));

                    // Forms are added as fetched entities with no projection; they are converted
                    // to view models when the forms sheet is written.
                    listForms.AddRange(((SPInsightOT)dbContext).ListForms.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable());
                }

                // A fixed "Statistics" entry with value 0 is added before any category count is
                // recorded.
                statisticsdictionary.Add("Statistics", 0);

                // A category gets a statistics entry only when it has items. The key is the value
                // sptreeNodedictionary holds for that node type.
                if (listDetails.Count() > 0)
                {
                    // Here listDetails.Count() runs the list query once more to get the number of
                    // lists.
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => SPTreeNodeType.Lists == m.Key).FirstOrDefault().Value, listDetails.Count());
                }

                // Counts are totals across all lists in the container. For example, two lists with
                // 3 and 4 content types give one entry of 7.
                if (listContentType.Count() > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListContentTypes).FirstOrDefault().Value, listContentType.Count());
                }

                if (listColumn.Count() > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListColumns).FirstOrDefault().Value, listColumn.Count());
                }

                if (listEventReceivers.Count > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListEventReceivers).FirstOrDefault().Value, listEventReceivers.Count());
                }

                // Views are recorded without a non-empty check, so the statistics get a views
                // entry even when its count is 0. The non-container branch guards this entry like
                // the others.
                statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListViews).FirstOrDefault().Value, listViews.Count());

                if (workflowAssociation.Count > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListWorkflowAssociations).FirstOrDefault().Value, workflowAssociation.Count());
                }

                if (userCustomAction.Count > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListUserCustomActions).FirstOrDefault().Value, userCustomAction.Count());
                }

                if (listForms.Count > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListForms).FirstOrDefault().Value, listForms.Count());
                }

                //Summary Worksheet
                CreateExcelDocument<ListViewModel>("Summary", null, statisticsdictionary, summarydictionary, indicator.Action, cts);
                // The summary sheet has just been created from statisticsdictionary and
                // summarydictionary, which is why every count had to be recorded beforehand.
                indicator.Action("Summary Page Added");
                // A progress value of 10 is reported once the summary sheet exists.
                indicator.OverallProgressValue(10);

                //data support
                if (listDetails.Count() > 0)
                {
                    // The sheet name is the value sptreeNodedictionary maps to the Lists node
                    // type, which is the same string used as the lists' statistics key. It is a
                    // label, not an identifier read from the web.
                    string webId = sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.Lists).FirstOrDefault().Value;
                    // The Select is lazy, so the list query runs again when the writer enumerates
                    // it. Each list entity is copied into a ListViewModel at that point.
                    UpdateExcelDifferentSheet(webId, listDetails.Select(m => new ListViewModel
                    {
                        Id = m.ID,
                        WebId = m.WebID,
                        Title = m.Title,
                        Description = m.Description,
                        ItemCount = m.ItemCount,
                        URL = m.URL,
                        ParentWebId = m.ParentWebID,
                        RootFolderUrl = m.RootFolderURL,
                        BaseTemplate = m.BaseTemplate,
                        BaseType = m.BaseType,
                        ContentTypesEnabled = m.ContentTypesEnabled,
                        EnableVersioning = m.EnableVersioning,
                        EnforceLookupValidation = m.EnforceLookupValidation,
                        Hidden = m.Hidden,
                        Ordered = m.Ordered,
                        Threaded = m.Threaded,
                        Orphaned = m.Orphaned
                    }), rowPosition, cts, indicator.Action);

                    // Reports progress and a message after the Lists sheet has been written.
                    indicator.OverallProgressValue(100);
                    indicator.Action("Lists Added");
                    // Every sheet that is actually written advances the position by one; skipped
                    // categories leave it unchanged.
                    rowPosition += 1;
                }

                // Category sheets are written in a fixed order and only for categories with items,
                // mirroring the checks that produced the statistics entries.
                if (listContentType.Count() > 0)
                {
                    // The sheet names here are literal strings passed to the writer and are
                    // separate from the statistics labels taken from sptreeNodedictionary.
                    UpdateExcelDifferentSheet("List Content Types", listContentType, rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                    indicator.OverallProgressValue(80);
                    indicator.Action("Lists Content Types Added");
                }

                if (listColumn.Count() > 0)
                {
                    // listColumn is already a List, so ToList passes the writer a copy of it.
                    UpdateExcelDifferentSheet("List Columns", listColumn.ToList(), rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                    indicator.OverallProgressValue(85);
                    indicator.Action("Lists Columns Added");
                }

                if (listEventReceivers.Count > 0)
                {
                    // This sheet and the views, workflow and custom action sheets set no progress
                    // value of their own; only the writer's messages reach indicator.Action.
                    UpdateExcelDifferentSheet("List Event Recievers", listEventReceivers, rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                }

                if (listViews.Count > 0)
                {
                    // The views sheet is guarded by a count check here, even though its statistics
                    // entry was added unconditionally.
                    UpdateExcelDifferentSheet("List Views", listViews, rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                }

                if (workflowAssociation.Count > 0)
                {
                    UpdateExcelDifferentSheet("Workflow Associations", workflowAssociation, rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                }

                if (userCustomAction.Count > 0)
                {
                    UpdateExcelDifferentSheet("User Customer Actions", userCustomAction, rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                }

                if (listForms.Count > 0)
                {
                    // Forms are converted here from the stored entities, with the entity's List
                    // stored in ListForm.
                    UpdateExcelDifferentSheet("List Forms", listForms.Select(m => new Models.ViewModels.ListFormViewModel
                    {
                        ItemType = m.ItemType,
                        ServerRelativeUrl = m.ServerRelativeUrl,
                        Url = m.Url,
                        ListForm = m.List
                    }), rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                    indicator.OverallProgressValue(95);
                    indicator.Action("Lists Forms Added");
                }

                // The final progress value and message are reported even when every category was
                // empty and only the summary sheet was written.
                indicator.OverallProgressValue(100);
                indicator.Action("Export Completed");
            }
            else
            {
                // Uses the same starting position as the container branch. Because no Lists sheet
                // is written in this mode, the first category sheet receives 2.
                int rowPosition = 2;

                // Selects the lists in this job whose uniqueId matches. If several rows match, all
                // of them are processed by the loop, and if none match, every category stays
                // empty.
                var listDetails = ((SPInsightOT)dbContext).Lists.AsNoTracking().Where(s => s.JobId == jobId && s.uniqueId == uniqueId).AsEnumerable();

                // These accumulators play the same role as in the container branch.
                List<ContentTypeViewModel> listContentType = new List<ContentTypeViewModel>();
                List<FieldViewModel> listColumn = new List<FieldViewModel>();
                List<EventReceiverViewModel> listEventReceivers = new List<EventReceiverViewModel>();
                List<ListViewViewModel> listViews = new List<ListViewViewModel>();
                List<WorkflowAssociationViewModel> workflowAssociation = new List<WorkflowAssociationViewModel>();
                List<UserCustomActionViewModel> userCustomAction = new List<UserCustomActionViewModel>();
                // Unlike the container branch, forms are mapped as they load, so this collection
                // holds ListFormViewModel items.
                List<Models.ViewModels.ListFormViewModel> listForms = new List<Models.ViewModels.ListFormViewModel>();

                string listId;

                // Walks each matched list by position, re-evaluating the deferred query for both
                // the count and the indexed lookup.
                for (int iter = 0; iter < listDetails.Count(); iter++)
                {
                    // Takes the ID of the list at this position to filter each child category.
                    listId = listDetails.ToList()[iter].ID;

                    // Uses the same job-and-list filter and in-memory projection as the container
                    // branch.
                    listContentType.AddRange(((SPInsightOT)dbContext).ListContentTypes.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                              m => new ContentTypeViewModel
                              {
                                  ContentTypeId = m.ContentTypeId,
                                  Name = m.Name,
                                  Description = m.Description,
                                  Group = m.Group,
                                  FormTemplateRegistered = m.FormTemplateRegistered,
                                  Hidden = m.Hidden,
                                  ParentContentTypeId = m.ParentContentTypeId,
                                  Sealed = m.Sealed,
                                  Scope = m.Scope,
                                  List = m.List
                              }));

                    listColumn.AddRange(((SPInsightOT)dbContext).ListColumns.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                       m => new FieldViewModel
                       {
                           AllowMultipleValues = m.AllowMultipleValues,
                           AutoIndex = m.AutoIndex,
                           Choices = m.Choices,
                           Description = m.Description,
                           EnforceUniqueValues = m.EnforceUniqueValues,
                           Filterable = m.Filterable,
                           FreeFormEntry = m.FreeFormEntry,
                           FromBaseType = m.FromBaseType,
                           Group = m.Group,
                           Hidden = m.Hidden,
                           Indexed = m.Indexed,
                           InternalName = m.InternalName,
                           IsDependentLookup = m.IsDependentLookup,
                           IsHTML = m.IsHTML,
                           Lookup = m.Lookup,
                           ParentFieldId = m.ParentFieldId,
                           ReadOnly = m.ReadOnly,
                           Required = m.Required,
                           RichText = m.RichText,
                           Sealed = m.Sealed,
                           Sortable = m.Sortable,
                           Type = m.Type,
                           List = m.List
                       }));

                    listEventReceivers.AddRange(((SPInsightOT)dbContext).EventReceivers.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                       m => new EventReceiverViewModel
                       {
                           Assembly = m.Assembly,
                           CanCancel = m.CanCancel,
                           Class = m.Class,
                           Data = m.Data,
                           HostId = m.HostId,
                           HostType = m.HostType,
                           ReceiverId = m.ReceiverId,
                           ReceiverOrder = m.ReceiverOrder,
                           SequenceNumber = m.SequenceNumber,
                           Synchronization = m.Synchronization,
                           List = m.List
                       }));

                    listViews.AddRange(((SPInsightOT)dbContext).ListViews.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                       m => new ListViewViewModel
                       {
                           Aggregations = m.Aggregations,
                           ContentTypeID = m.ContentTypeID,
                           DefaultView = m.DefaultView,
                           DefaultViewForContentType = m.DefaultViewForContentType,
                           EditorModified = m.EditorModified,
                           Hidden = m.Hidden,
                           ID = m.ID,
                           InlineEditing = m.InlineEditing,
                           IsCustom = m.IsCustom,
                           ModeratedView = m.ModeratedView,
                           MultipleEditing = m.MultipleEditing,
                           OrderedView = m.OrderedView,
                           PageRenderType = m.PageRenderType,
                           PersonalView = m.PersonalView,
                           ReadOnlyView = m.ReadOnlyView,
                           ReadOnlyViewContentTypeID = m.ReadOnlyViewContentTypeID,
                           RowLimit = m.RowLimit,
                           ScopeType = m.ScopeType,
                           StyleID = m.StyleID,
                           TabularView = m.TabularView,
                           TabularViewContentTypeID = m.TabularViewContentTypeID,
                           Threaded = m.Threaded,
                           ViewType = m.ViewType,
                           ViewWebParts = m.ViewWebParts,
                           RequiresClientIntegration = m.RequiresClientIntegration,
                           List = m.List
                       }));

                    // The trailing comma in the initializer is legal C# and has no effect on the
                    // mapping.
                    workflowAssociation.AddRange(((SPInsightOT)dbContext).WorkflowAssociations.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                       m => new WorkflowAssociationViewModel
                       {
                           BaseTemplate = m.BaseTemplate,
                           BaseTemplateName = m.BaseTemplateName,
                           Hidden = m.Hidden,
                           ID = m.ID,
                           ListId = m.ListId,
                           ContentTypeId = m.ContentTypeId,
                           HistoryListId = m.HistoryListId,
                           IsCrossSiteAssociation = m.IsCrossSiteAssociation,
                           StatusNameOnTop = m.StatusNameOnTop,
                           StatusNameOnTopURL = m.StatusNameOnTopURL,
                           N2010IPFSURL = m.N2010IPFSURL,
                           Modified = m.Modified,
                           Name = m.Name,
                           TaskListId = m.TaskListId,
                           Upgraded = m.Upgraded,
                           ListName = m.List.Title,
                           List = m.List,
                       }));

                    userCustomAction.AddRange(((SPInsightOT)dbContext).UserCustomActions.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                       m => new UserCustomActionViewModel
                       {
                           ControlAssembly = m.ControlAssembly,
                           ControlClass = m.ControlClass,
                           CustomActionDescription = m.CustomActionDescription,
                           DescriptionResource = m.DescriptionResource,
                           Group = m.Group,
                           GroupResource = m.GroupResource,
                           URL = m.URL,
                           ImageURL = m.ImageURL,
                           Location = m.Location,
                           Name = m.Name,
                           RegistrationId = m.RegistrationId,
                           RegistrationType = m.RegistrationType,
                           Rights = m.Rights,
                           Scope = m.Scope,
                           Sequence = m.Sequence,
                           Title = m.Title,
                           TitleResource = m.TitleResource,
                           VersionOfUserCustomAction = m.VersionOfUserCustomAction,
                           List = m.List
                       }));

                    // Forms are projected immediately here, storing the List reference in
                    // ListForm.
                    listForms.AddRange(((SPInsightOT)dbContext).ListForms.AsNoTracking().Where(m => m.List.JobId == jobId && m.List.ID == listId).AsEnumerable().Select(
                       m => new Models.ViewModels.ListFormViewModel
                       {
                           ItemType = m.ItemType,
                           ServerRelativeUrl = m.ServerRelativeUrl,
                           Url = m.Url,
                           ListForm = m.List
                       }));
                }

                // No Lists count is recorded in this mode, because the list details go onto the
                // summary page instead of their own sheet.
                statisticsdictionary.Add("Statistics", 0);

                if (listContentType.Count() > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListContentTypes).FirstOrDefault().Value, listContentType.Count());
                }

                if (listColumn.Count() > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListColumns).FirstOrDefault().Value, listColumn.Count());
                }

                if (listEventReceivers.Count > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListEventReceivers).FirstOrDefault().Value, listEventReceivers.Count());
                }

                // Here views get a statistics entry only when at least one exists.
                if (listViews.Count > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListViews).FirstOrDefault().Value, listViews.Count());
                }

                if (workflowAssociation.Count > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListWorkflowAssociations).FirstOrDefault().Value, workflowAssociation.Count());
                }

                if (userCustomAction.Count > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListUserCustomActions).FirstOrDefault().Value, userCustomAction.Count());
                }

                if (listForms.Count > 0)
                {
                    statisticsdictionary.Add(sptreeNodedictionary.Where(m => m.Key == SPTreeNodeType.ListForms).FirstOrDefault().Value, listForms.Count());
                }

                // The list details are copied into ListViewModel objects and materialized with
                // ToList. They are then passed to GenerateTransposedTable, whose resulting
                // DataTable feeds the summary page.
                DataTable dataTable = GenerateTransposedTable(listDetails.Select(m => new ListViewModel
                {
                    Id = m.ID,
                    WebId = m.WebID,
                    Title = m.Title,
                    Description = m.Description,
                    ItemCount = m.ItemCount,
                    URL = m.URL,
                    ParentWebId = m.ParentWebID,
                    RootFolderUrl = m.RootFolderURL,
                    BaseTemplate = m.BaseTemplate,
                    BaseType = m.BaseType,
                    ContentTypesEnabled = m.ContentTypesEnabled,
                    EnableVersioning = m.EnableVersioning,
                    EnforceLookupValidation = m.EnforceLookupValidation,
                    Hidden = m.Hidden,
                    Ordered = m.Ordered,
                    Threaded = m.Threaded,
                    Orphaned = m.Orphaned
                }).ToList());

                // A reader over that table is what CreateSummaryPage receives as the list-detail
                // source, together with the recorded counts.
                DataTableReader dataTableReader = dataTable.CreateDataReader();

                // This is the only awaited call in the method. It writes the summary from the list
                // details, statisticsdictionary and summarydictionary before any category sheet is
                // added.
                await CreateSummaryPage("Summary", dataTableReader, statisticsdictionary, summarydictionary, cts, indicator.Action);
                // Reports "Lists Added" here because the list details were written as part of the
                // summary page.
                indicator.Action("Lists Added");
                indicator.OverallProgressValue(10);

                //data support

                if (listContentType.Count() > 0)
                {
                    // The category sheets follow the same order, names and guards as in the
                    // container branch.
                    UpdateExcelDifferentSheet("List Content Types", listContentType, rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                    indicator.OverallProgressValue(80);
                    indicator.Action("Lists Content Types Added");
                }

                if (listColumn.Count() > 0)
                {
                    // Passes the writer a copy of the already materialized column list.
                    UpdateExcelDifferentSheet("List Columns", listColumn.ToList(), rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                    indicator.OverallProgressValue(85);
                    indicator.Action("Lists Columns Added");
                }

                if (listEventReceivers.Count > 0)
                {
                    // No progress value is set for the event receiver, view, workflow or custom
                    // action sheets in this branch either.
                    UpdateExcelDifferentSheet("List Event Recievers", listEventReceivers, rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                }

                if (listViews.Count > 0)
                {
                    UpdateExcelDifferentSheet("List Views", listViews, rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                }

                if (workflowAssociation.Count > 0)
                {
                    UpdateExcelDifferentSheet("Workflow Associations", workflowAssociation, rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                }

                if (userCustomAction.Count > 0)
                {
                    UpdateExcelDifferentSheet("User Customer Actions", userCustomAction, rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                }

                if (listForms.Count > 0)
                {
                    // listForms already holds view models, so ToList only copies the collection
                    // for the writer.
                    UpdateExcelDifferentSheet("List Forms", listForms.ToList(), rowPosition, cts, indicator.Action);
                    rowPosition += 1;
                    indicator.OverallProgressValue(95);
                    indicator.Action("Lists Forms Added");
                }

                // The final progress and completion message are reported whether or not any
                // category sheet was written.
                indicator.OverallProgressValue(100);
                indicator.Action("Export Completed");
            }
        }
    }
}
