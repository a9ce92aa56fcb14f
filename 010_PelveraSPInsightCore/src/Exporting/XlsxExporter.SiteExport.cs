/*
 * Builds an Excel report from everything stored for the current job's webs and their lists. Webs
 * are loaded from dbContext. Site-scoped tables are then queried once per web, and list-scoped
 * tables once per collected list, with rows projected into view models and appended to one list
 * per category. Categories that have rows are counted into statisticsdictionary, and the first
 * web's ancestor URL goes into summarydictionary. A summary page is written next. Then each
 * non-empty category gets its own sheet through UpdateExcelDifferentSheet, with overallCount
 * supplying consecutive positions and the indicator field receiving fixed progress milestones.
 */
#region Namespaces

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.Windows.Application.Logging;

using A = DocumentFormat.OpenXml.Drawing;
using S = DocumentFormat.OpenXml.Spreadsheet;
#endregion

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Data comes from the instance's dbContext, filtered by its jobId. The summary and
        /// statistics dictionaries filled here are instance fields that are handed to the summary
        /// writers. Progress text and milestones go through the instance's indicator field when it
        /// is set, and every progress callback passed to the writers is null otherwise.
        /// </summary>
        public async Task SiteExport(SPSite site, IProgressIndicator indicator, CancellationToken cts)
        {
            try
            {
                // Cancellation is checked here only once, before any query runs. After that the
                // token is only handed on to CreateSummaryPage, CreateExcelDocument and each
                // UpdateExcelDifferentSheet call.
                if (cts.IsCancellationRequested)
                {
                    return;
                }
                // This is the position argument for UpdateExcelDifferentSheet, incremented after
                // each sheet is written, so only non-empty categories use a number. Example: with
                // three webs and some site templates, "Sites" is written with 2 and "Site
                // Templates" with 3. With one web no Sites sheet is written, so "Site Templates"
                // gets 2.
                int overallCount = 2;
                // AsEnumerable leaves this as an unexecuted query, so each Count(), ToList(),
                // FirstOrDefault() or Select below enumerates it again against the database
                // instead of reusing one result. AsNoTracking keeps the loaded Web entities out of
                // the context's change tracking.
                IEnumerable<Web> siteCollectionInformation = dbContext.Webs.AsNoTracking().Where(s => s.JobId == this.jobId).AsEnumerable();
                // These accumulators collect rows across all webs of the job. Rows from every web
                // go into the same list, so each site-level sheet holds the combined rows of all
                // webs, and none of these projections adds a field naming the source web.
                List<AllSiteTemplateViewModel> allSiteTemplates = new List<AllSiteTemplateViewModel>();
                List<AllListTemplateViewModel> allListTemplates = new List<AllListTemplateViewModel>();
                List<FeatureViewModel> siteFeatures = new List<FeatureViewModel>();
                List<FieldViewModel> siteColumns = new List<FieldViewModel>();
                List<GroupViewModel> siteGroups = new List<GroupViewModel>();
                List<ContentTypeViewModel> siteContentTypes = new List<ContentTypeViewModel>();
                List<UserViewModel> siteUsers = new List<UserViewModel>();
                List<SitePermissionViewModel> sitePermissions = new List<SitePermissionViewModel>();
                List<PermissionLevelViewModel> sitePermissionLevels = new List<PermissionLevelViewModel>();
                List<WebPartsViewModel> siteWebPartsDetails = new List<WebPartsViewModel>();
                // Unlike the other accumulators, this holds the List entities themselves. Their ID
                // values drive the per-list loop below, and they are projected to ListViewModel
                // only when the "Lists and Libraries" sheet is written.
                List<List> listinformation = new List<List>();
                // Each pass runs the web query twice, once for Count() in the condition and once
                // for ToList(). The index then picks the web whose ID filters every site-scoped
                // query in the body.
                for (int count = 0; count < siteCollectionInformation.Count(); count++)
                {
                    // The web ID is turned into a string because the filters below compare it with
                    // the ID of each row's related Web.
                    string siteId = siteCollectionInformation.ToList()[count].ID.ToString();
                    // Each query filters on the related web's JobId and ID, then switches to
                    // in-memory LINQ with AsEnumerable. That way the object initializer projection
                    // runs on loaded rows instead of being translated into the database query.
                    allSiteTemplates.AddRange(dbContext.AllSiteTemplates.AsNoTracking().Where(m => m.Web.JobId == this.jobId && m.Web.ID == siteId).AsEnumerable().Select(m => new AllSiteTemplateViewModel { Title = m.Title, Name = m.Name, LocalizationId = m.LocalizationId, DisplayCategory = m.DisplayCategory, Lcid = m.Lcid, Language = m.Language }));
                    allListTemplates.AddRange(dbContext.AllListTemplates.AsNoTracking().Where(m => m.Web.JobId == this.jobId && m.Web.ID == siteId).AsEnumerable().Select(m => new AllListTemplateViewModel { Name = m.Name, ServerTemplateCanCreate = m.ServerTemplateCanCreate, DisplayCategory = m.DisplayCategory, IsHidden = m.IsHidden, InstallationPath = m.InstallationPath, OnQuickLaunch = m.OnQuickLaunch, OnQuickLaunchOfOnline = m.OnQuickLaunchOfOnline, OnQuickLaunchOfOnPremises = m.OnQuickLaunchOfOnPremises, FeatureID = m.FeatureID, Type = m.Type, BaseType = m.BaseType, Image = m.Image }));
                    siteFeatures.AddRange(dbContext.SiteFeatures.AsNoTracking().Where(m => m.Web.JobId == this.jobId && m.Web.ID == siteId).AsEnumerable().Select(m => new FeatureViewModel { ScopeId = m.ScopeId, FeatureName = m.FeatureName, FeatureID = m.FeatureID, IsFeatureUsed = m.IsFeatureUsed, IsFeatureDefinitionVisible = m.IsFeatureDefinitionVisible, Title = m.Title, Description = m.Description, ActivationDependencies = m.ActivationDependencies, AllowActivationInChildSite = m.AllowActivationInChildSite, AllowGlobalActivation = m.AllowGlobalActivation, AllowSiteActivation = m.AllowSiteActivation, ActivationStatus = m.ActivationStatus }));
                    // Site columns and list columns share FieldViewModel with the same field
                    // mapping, just as site and list content types share ContentTypeViewModel, so
                    // each pair of sheets is built from the same type.
                    siteColumns.AddRange(dbContext.SiteColumns.AsNoTracking().Where(m => m.Web.JobId == this.jobId && m.Web.ID == siteId).AsEnumerable().Select(m => new FieldViewModel { Id = m.Id, ColumnName = m.ColumnName, ColumnID = m.ColumnID, Title = m.Title, InternalName = m.InternalName, Description = m.Description, Hidden = m.Hidden, FieldType = m.FieldType, GroupName = m.GroupName, RequiredField = m.RequiredField, ScopeId = m.ScopeId, AdditionalInformation = m.AdditionalInformation }));
                    siteGroups.AddRange(dbContext.Groups.AsNoTracking().Where(m => m.Web.JobId == this.jobId && m.Web.ID == siteId).AsEnumerable().Select(m => new GroupViewModel { Id = m.Id, GroupName = m.GroupName, GroupDescription = m.GroupDescription, GroupDefaultUser = m.GroupDefaultUser, GroupOwner = m.GroupOwner, OwnerIsAUser = m.OwnerIsAUser }));
                    siteContentTypes.AddRange(dbContext.SiteContentTypes.AsNoTracking().Where(m => m.Web.JobId == this.jobId && m.Web.ID == siteId).AsEnumerable().Select(m => new ContentTypeViewModel() { Id = m.Id, ContentTypeId = m.ContentTypeId, ContentTypeName = m.ContentTypeName, ContentTypeDescription = m.ContentTypeDescription, ContentTypeGroup = m.ContentTypeGroup, IsContentTypeFromHub = m.IsContentTypeFromHub, IsContentTypeSealed = m.IsContentTypeSealed, ScopeId = m.ScopeId, AssociatedWorkFlows = m.AssociatedWorkFlows, FieldLinks = m.FieldLinks, ReadOnly = m.ReadOnly, Hidden = m.Hidden, Sealed = m.Sealed }));
                    siteUsers.AddRange(dbContext.Users.AsNoTracking().Where(m => m.Web.JobId == this.jobId && m.Web.ID == siteId).AsEnumerable().Select(m => new UserViewModel() { Id = m.Id, IsSiteAdmin = m.IsSiteAdmin, LookupId = m.LookupId, DisplayName = m.DisplayName, Name = m.Name, Email = m.Email }));
                    // SitePermissions here and WebPermissionLevels two lines below reach their web
                    // through a navigation named webs. WebParts uses one named web. The job and
                    // web conditions are the same as in the queries above.
                    sitePermissions.AddRange(dbContext.SitePermissions.AsNoTracking().Where(m => m.webs.JobId == this.jobId && m.webs.ID == siteId).AsEnumerable().Select(m => new SitePermissionViewModel() { Id = m.Id, RoleTitle = m.RoleTitle, RoleDescription = m.RoleDescription, RoleType = m.RoleType, Name = m.Name, PrincipalType = m.PrincipalType }));
                    siteWebPartsDetails.AddRange(dbContext.WebParts.AsNoTracking().Where(m => m.web.JobId == this.jobId && m.web.ID == siteId).AsEnumerable().Select(m => new WebPartsViewModel() { Id = m.Id, ImportErrorMessage = m.ImportErrorMessage, ImportWarning = m.ImportWarning, Title = m.Title, ZoneId = m.ZoneId, Description = m.Description, Theme = m.Theme, IsIncludedFilters = m.IsIncludedFilters, Direction = m.Direction, ChromeType = m.ChromeType, ExportMode = m.ExportMode, IsVisible = m.IsVisible, Hidden = m.Hidden, AllowDelete = m.AllowDelete, AllowClose = m.AllowClose, AllowMinimize = m.AllowMinimize, AllowZoneChange = m.AllowZoneChange, AllowConnect = m.AllowConnect, AllowModifyPersonalization = m.AllowModifyPersonalization, AllowEdit = m.AllowEdit, AllowHide = m.AllowHide, TitleUrl = m.TitleUrl, AssemblyName = m.AssemblyName, ClassName = m.ClassName, FrameType = m.FrameType, FrameState = m.FrameState }));
                    // This projection copies no Id, so permission level rows carry only the name,
                    // description and kind.
                    sitePermissionLevels.AddRange(dbContext.WebPermissionLevels.AsNoTracking().Where(m => m.webs.JobId == this.jobId && m.webs.ID == siteId).AsEnumerable().Select(m => new PermissionLevelViewModel() { PermissionName = m.PermissionName, Description = m.Description, PermissionKind = m.PermissionKind }));

                    // Here AsEnumerable comes before Where, so the job and web condition is
                    // applied in memory to the rows read from the Lists table for each web. In the
                    // lines above, the condition is part of the database query instead.
                    listinformation.AddRange(dbContext.Lists.AsNoTracking().AsEnumerable().Where(m => m.Web.JobId == jobId && m.Web.ID == siteId).AsEnumerable());
                }
                // List-level accumulators, filled from every list collected above. Rows from all
                // lists of all webs share one list per category.
                List<ContentTypeViewModel> listContentTypes = new List<ContentTypeViewModel>();
                List<FieldViewModel> listColumns = new List<FieldViewModel>();
                List<EventReceiverViewModel> listEventReciver = new List<EventReceiverViewModel>();
                List<ListViewViewModel> listViewInformation = new List<ListViewViewModel>();
                List<WorkflowAssociationViewModel> listWorkFlowAssociation = new List<WorkflowAssociationViewModel>();
                List<UserCustomActionViewModel> listUserCustomActions = new List<UserCustomActionViewModel>();
                List<ListFormViewModel> listForms = new List<ListFormViewModel>();
                List<ListPermissionViewModel> listPermissions = new List<ListPermissionViewModel>();
                List<ListItemMetaDataViewModel> listItemMetaDatas = new List<ListItemMetaDataViewModel>();

                // listinformation is already materialized, so Count() and ToList() here only work
                // in memory. Each list's string ID filters the list-scoped tables together with
                // jobId. The web is not part of the condition, so rows are matched by list ID
                // across all webs of the job.
                for (int count = 0; count < listinformation.Count(); count++)
                {
                    string listId = listinformation.ToList()[count].ID;
                    listContentTypes.AddRange(dbContext.ListContentTypes.AsNoTracking().Where(m => m.List.JobId == this.jobId && m.List.ID == listId).AsEnumerable().Select(m => new ContentTypeViewModel() { Id = m.Id, ContentTypeName = m.ContentTypeName, ContentTypeId = m.ContentTypeId, ContentTypeDescription = m.ContentTypeDescription, ContentTypeGroup = m.ContentTypeGroup, IsContentTypeFromHub = m.IsContentTypeFromHub, IsContentTypeSealed = m.IsContentTypeSealed, AssociatedWorkFlows = m.AssociatedWorkFlows, FieldLinks = m.FieldLinks, ScopeId = m.ScopeId, ReadOnly = m.ReadOnly, Hidden = m.Hidden, Sealed = m.Sealed }));
                    listColumns.AddRange(dbContext.ListColumns.AsNoTracking().Where(m => m.List.JobId == this.jobId && m.List.ID == listId).AsEnumerable().Select(m => new FieldViewModel() { Id = m.Id, ColumnName = m.ColumnName, ColumnID = m.ColumnID, Title = m.Title, InternalName = m.InternalName, Description = m.Description, Hidden = m.Hidden, FieldType = m.FieldType, GroupName = m.GroupName, RequiredField = m.RequiredField, ScopeId = m.ScopeId, AdditionalInformation = m.AdditionalInformation }));
                    listEventReciver.AddRange(dbContext.EventReceivers.AsNoTracking().Where(m => m.List.JobId == this.jobId && m.List.ID == listId).AsEnumerable().Select(m => new EventReceiverViewModel() { Id = m.Id, Synchronization = m.Synchronization, AssemblyName = m.AssemblyName, ClassName = m.ClassName, Data = m.Data, EventReceiverType = m.EventReceiverType, Name = m.Name, SequenceNumber = m.SequenceNumber }));
                    listViewInformation.AddRange(dbContext.ListViews.AsNoTracking().Where(m => m.List.JobId == this.jobId && m.List.ID == listId).AsEnumerable().Select(m => new ListViewViewModel() { ViewName = m.ViewName, ViewURL = m.ViewURL, IsViewAmsx = m.IsViewAmsx, IsViewDefaultview = m.IsViewDefaultview, IsViewHiden = m.IsViewHiden, IsViewHTML = m.IsViewHTML, ListViewType = m.ListViewType, ReadyUI = m.ReadyUI }));
                    listWorkFlowAssociation.AddRange(dbContext.WorkflowAssociations.AsNoTracking().Where(m => m.List.JobId == this.jobId && m.List.ID == listId).AsEnumerable().Select(m => new WorkflowAssociationViewModel() { Name = m.Name, AssociationId = m.AssociationId, AssociationType = m.AssociationType, Enabled = m.Enabled, HadInstance = m.HadInstance, SupportsSkipToStage = m.SupportsSkipToStage, SupportsTermination = m.SupportsTermination, Version = m.Version, WorkFlowType = m.WorkFlowType }));
                    listUserCustomActions.AddRange(dbContext.UserCustomActions.AsNoTracking().Where(m => m.List.JobId == this.jobId && m.List.ID == listId).AsEnumerable().Select(m => new UserCustomActionViewModel() { Description = m.Description, ImageUrl = m.ImageUrl, Sequence = m.Sequence, Title = m.Title, Location = m.Location, RequiredPermission = m.RequiredPermission, RequiredSiteInstalled = m.RequiredSiteInstalled, RequiredBaseTemplateId = m.RequiredBaseTemplateId, RegistrationType = m.RegistrationType, Rights = m.Rights, Url = m.Url, UserCustomActionId = m.UserCustomActionId }));
                    // Of the list-level projections, only forms copy the parent list and parent
                    // web IDs into their rows.
                    listForms.AddRange(dbContext.ListForms.AsNoTracking().Where(m => m.List.JobId == this.jobId && m.List.ID == listId).AsEnumerable().Select(m => new ListFormViewModel() { Id = m.Id, ParentListID = m.ParentListID, ParentWebID = m.ParentWebID, FormURL = m.FormURL, FormType = m.FormType }));
                    // ListPermissions and ListItemMetaDatas reach their list through a navigation
                    // named lists. Their conditions match those of the other list queries.
                    listPermissions.AddRange(dbContext.ListPermissions.AsNoTracking().Where(m => m.lists.JobId == this.jobId && m.lists.ID == listId).AsEnumerable().Select(m => new ListPermissionViewModel() { Id = m.Id, MemberType = m.MemberType, MemberName = m.MemberName, PermissionKind = m.PermissionKind, PermissionKindName = m.PermissionKindName }));
                    listItemMetaDatas.AddRange(dbContext.ListItemMetaDatas.AsNoTracking().Where(m => m.lists.JobId == this.jobId && m.lists.ID == listId).AsEnumerable().Select(m => new ListItemMetaDataViewModel() { Id = m.Id, DocumentSetSharedProperties = m.DocumentSetSharedProperties, DocumentSetWelcomePage = m.DocumentSetWelcomePage, FileName = m.FileName }));
                }
                // The URL comes from the first web the query returns. If the job has no webs,
                // FirstOrDefault yields null and reading FirstUniqueAncestorWeb throws. The catch
                // block logs and rethrows that before any sheet is written.
                this.summarydictionary.Add("Site Collection URL", siteCollectionInformation.FirstOrDefault().FirstUniqueAncestorWeb);
                // This fixed entry is added before any category count.
                this.statisticsdictionary.Add("Statistics", 0);
                // The web count is recorded only when there are several webs. A single web is
                // shown in detail on the summary page instead, through the branch further down.
                if (siteCollectionInformation.Count() > 1)
                {
                    // Each label is the value paired with the matching SPTreeNodeType in
                    // sptreeNodedictionary, found by scanning its entries with Where. The count is
                    // the number of rows collected for that category.
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.Site).FirstOrDefault().Value, siteCollectionInformation.Count());
                }
                // Every category from here on is added only when it has rows, matching the guards
                // on the sheet writes below. So each statistics entry has a matching sheet, and
                // the single-web case, which puts the web on the summary page, adds neither.
                if (allSiteTemplates.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.SiteTemplates).FirstOrDefault().Value, allSiteTemplates.Count);
                }
                if (allListTemplates.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.ListTemplates).FirstOrDefault().Value, allListTemplates.Count);
                }
                if (siteFeatures.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.SiteFeatures).FirstOrDefault().Value, siteFeatures.Count);
                }
                if (siteColumns.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.SiteColumns).FirstOrDefault().Value, siteColumns.Count);
                }
                if (siteGroups.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.SiteGroups).FirstOrDefault().Value, siteGroups.Count);
                }
                if (siteContentTypes.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.SiteContentTypes).FirstOrDefault().Value, siteContentTypes.Count);
                }
                if (siteUsers.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.SiteUsers).FirstOrDefault().Value, siteUsers.Count);
                }
                if (sitePermissions.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.SitePermissions).FirstOrDefault().Value, sitePermissions.Count);
                }
                if (siteWebPartsDetails.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.SiteWebPartsDetails).FirstOrDefault().Value, siteWebPartsDetails.Count);
                }
                if (sitePermissionLevels.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.SitePermissionLevels).FirstOrDefault().Value, sitePermissionLevels.Count);
                }
                if (listinformation.Count > 0)
                {
                    // This counts the collected List entities, that is, the lists of all webs
                    // together.
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.ListOrLibrary).FirstOrDefault().Value, listinformation.Count());
                }

                // The list-level counts follow the same pattern, each totalled over every
                // collected list.
                if (listContentTypes.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.ListContentTypes).FirstOrDefault().Value, listContentTypes.Count);
                }
                if (listColumns.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.ListColumns).FirstOrDefault().Value, listColumns.Count);
                }
                if (listEventReciver.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.ListEventRecivers).FirstOrDefault().Value, listEventReciver.Count);
                }
                if (listViewInformation.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.ListViews).FirstOrDefault().Value, listViewInformation.Count);
                }
                if (listWorkFlowAssociation.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.WorkFlowAssociations).FirstOrDefault().Value, listWorkFlowAssociation.Count);
                }
                if (listUserCustomActions.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.UserCustomActions).FirstOrDefault().Value, listUserCustomActions.Count);
                }
                if (listForms.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.ListForms).FirstOrDefault().Value, listForms.Count);
                }
                if (listPermissions.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.ListPermissions).FirstOrDefault().Value, listPermissions.Count);
                }
                if (listItemMetaDatas.Count > 0)
                {
                    this.statisticsdictionary.Add(this.sptreeNodedictionary.Where(d => d.Key == SPTreeNodeType.ListContentMetaData).FirstOrDefault().Value, listItemMetaDatas.Count);
                }

                // The condition holds only for exactly one web. Example: one web produces the
                // transposed summary page. Three webs take the else branch, which writes a plain
                // summary plus a separate "Sites" sheet.
                if (siteCollectionInformation.Count() > 0 && siteCollectionInformation.Count() <= 1)
                {
                    // The single web is projected to WebViewModel, turned into a table by
                    // GenerateTransposedTable, and read through a data reader created from that
                    // table. CreateSummaryPage then receives it together with both dictionaries.
                    var webInformation = this.GenerateTransposedTable(siteCollectionInformation.Select(f => new WebViewModel() { Created = f.Created, Created1 = f.Created1, FirstUniqueAncestorWeb = f.FirstUniqueAncestorWeb, ID = f.ID, SiteId = f.SiteId, Title = f.Title, Language = f.Language, Url = f.Url, ParentWebID = f.ParentWebID, RecycleBinItemCount = f.RecycleBinItemCount, RecycleBinItemCountForUser = f.RecycleBinItemCountForUser, RecycleBinItemCountForUser1 = f.RecycleBinItemCountForUser1, SiteLogoUrl = f.SiteLogoUrl, SiteUrl = f.SiteUrl, UIVersion = f.UIVersion, UIVersionConfiguration = f.UIVersionConfiguration }).ToList(), null).CreateDataReader();
                    // This is the only writer that is awaited. The callback forwards each progress
                    // message to the indicator, or is null when no indicator is set. No Sites
                    // sheet is written in this branch, so overallCount stays at 2 for the next
                    // sheet.
                    await this.CreateSummaryPage("Summary", webInformation, statisticsdictionary, summarydictionary, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    if (this.indicator != null)
                    {
                        this.indicator.Action("Sites Added");
                        this.indicator.OverallProgressValue(10);
                    }
                }
                else
                {
                    // With a null data argument, the summary is written from the two dictionaries
                    // alone. WebViewModel only fills the generic type argument.
                    this.CreateExcelDocument<WebViewModel>("Summary", null, statisticsdictionary, summarydictionary, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null, cts, null);
                    if (this.indicator != null)
                    {
                        this.indicator.Action("Summary Page Added");
                        this.indicator.OverallProgressValue(10);
                    }
                    // This guard means an empty web set writes no Sites sheet and leaves
                    // overallCount unchanged.
                    if (siteCollectionInformation.Count() > 0)
                    {
                        // The webs are projected into WebViewModel, which enumerates the web query
                        // once more, and written to the "Sites" sheet at position overallCount,
                        // which is 2 at this point.
                        this.UpdateExcelDifferentSheet("Sites", siteCollectionInformation.Select(f => new WebViewModel() { Created = f.Created, Created1 = f.Created1, FirstUniqueAncestorWeb = f.FirstUniqueAncestorWeb, ID = f.ID, SiteId = f.SiteId, Title = f.Title, Language = f.Language, Url = f.Url, ParentWebID = f.ParentWebID, RecycleBinItemCount = f.RecycleBinItemCount, RecycleBinItemCountForUser = f.RecycleBinItemCountForUser, RecycleBinItemCountForUser1 = f.RecycleBinItemCountForUser1, SiteLogoUrl = f.SiteLogoUrl, SiteUrl = f.SiteUrl, UIVersion = f.UIVersion, UIVersionConfiguration = f.UIVersionConfiguration }).ToList(), overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                        if (this.indicator != null)
                        {
                            this.indicator.Action("Sites Added");
                            this.indicator.OverallProgressValue(20);
                        }
                        overallCount++;
                    }
                }
                // Each remaining block follows one pattern: write the category to its own sheet at
                // the current overallCount, advance the counter, then report a fixed milestone.
                // Milestones are constants and do not depend on row counts. The order of the
                // blocks sets the order of the sheets.
                if (allSiteTemplates.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("Site Templates", allSiteTemplates, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(20);
                        this.indicator.Action("Site Templates Added");
                    }
                }
                if (allListTemplates.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("List Templates", allListTemplates, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(30);
                        this.indicator.Action("List Templates Added");
                    }
                }
                if (siteFeatures.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("Site Features", siteFeatures, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(50);
                        this.indicator.Action("Site Features Added");
                    }
                }
                if (siteColumns.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("Site Columns", siteColumns, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(55);
                        this.indicator.Action("Site Columns Added");
                    }
                }
                if (siteGroups.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("Groups", siteGroups, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                }
                // This block sits outside the Groups guard, so the 60 milestone and "Groups Added"
                // are reported even when there were no groups.
                if (this.indicator != null)
                {
                    this.indicator.OverallProgressValue(60);
                    this.indicator.Action("Groups Added");
                }
                // Site content types here and web parts below report no progress inside their
                // blocks. The message naming site content types is sent unconditionally after the
                // permission levels block.
                if (siteContentTypes.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("Site Content Types", siteContentTypes, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                }
                if (siteUsers.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("Users", siteUsers, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(70);
                        this.indicator.Action("Users Added");
                    }
                }
                // Users, site permissions and permission levels all report 70, so the bar does not
                // move between them and only the message text changes.
                if (sitePermissions.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("Site Permissions", sitePermissions, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(70);
                        this.indicator.Action("Site Permissions Added");
                    }
                }
                if (siteWebPartsDetails.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("Web Parts", siteWebPartsDetails, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                }
                if (sitePermissionLevels.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("Site Permission Levels", sitePermissionLevels, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(70);
                        this.indicator.Action("Site Permission Levels Added");
                    }
                }
                // This is sent whether or not any content types were written, and after the sheets
                // written following them.
                if (this.indicator != null)
                {
                    this.indicator.OverallProgressValue(70);
                    this.indicator.Action("Site Content Types Added");
                }
                // The projection copies only the listed fields into ListViewModel, so no other
                // List property reaches this sheet.
                if (listinformation.Count() > 0)
                {
                    this.UpdateExcelDifferentSheet("Lists and Libraries", listinformation.Select(list => new ListViewModel() { Title = list.Title, Description = list.Description, Author = list.Author, EmailAlias = list.EmailAlias, HasUniqueRoleDefinitions = list.HasUniqueRoleDefinitions, IRMEnabled = list.IRMEnabled, IRMExpire = list.IRMExpire, IRMReject = list.IRMReject, IsListHidden = list.IsListHidden, IsListQuickLunch = list.IsListQuickLunch, SendToLocationName = list.SendToLocationName, SendToLocationUrl = list.SendToLocationUrl, EntityTypeName = list.EntityTypeName, TemplateType = list.TemplateType, WebRelativeUrl = list.WebRelativeUrl }).ToList(), overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(75);
                        this.indicator.Action("Lists Added");
                    }
                }
                // List content types and list columns move the bar to 80 and 85.
                if (listContentTypes.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("List Content Types", listContentTypes, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(80);
                        this.indicator.Action("Lists Content Types Added");
                    }
                }
                if (listColumns.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("List Columns", listColumns, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(85);
                        this.indicator.Action("Lists Columns Added");
                    }
                }
                // Event receivers, views, workflow associations and user custom actions write
                // their sheets without a progress update, so the bar stays at the last milestone
                // reached across them.
                if (listEventReciver.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("List Event Recievers", listEventReciver, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                }
                if (listViewInformation.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("List Views", listViewInformation, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                }
                if (listWorkFlowAssociation.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("Workflow Associations", listWorkFlowAssociation, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                }
                if (listUserCustomActions.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("User Customer Actions", listUserCustomActions, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                }
                // Forms, permissions and item metadata all report 95. The jump to 100 comes only
                // after every sheet has been written.
                if (listForms.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("List Forms", listForms, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(95);
                        this.indicator.Action("List Forms Added");
                    }
                }
                if (listPermissions.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("List Permissions", listPermissions, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(95);
                        this.indicator.Action("List Permissions Added");
                    }
                }
                if (listItemMetaDatas.Count > 0)
                {
                    this.UpdateExcelDifferentSheet("List Content MetaData", listItemMetaDatas, overallCount, cts, this.indicator != null ? (s) => this.indicator.Action(s) : (Action<string>)null);
                    overallCount++;
                    if (this.indicator != null)
                    {
                        this.indicator.OverallProgressValue(95);
                        this.indicator.Action("List Content MetaData Added");
                    }
                }
                if (this.indicator != null)
                {
                    // Reached only when no exception was thrown. On failure the catch block logs
                    // the error and rethrows it to the caller, so no completion message is sent.
                    this.indicator.OverallProgressValue(100);
                    this.indicator.Action("Export Completed");
                }
            }
            catch (Exception ex)
            {
                // Any exception raised during the queries, the statistics or the sheet writing is
                // logged here and rethrown to the caller. The workbook is left in whatever state
                // the last successful sheet write produced.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "SiteExport()", ex);
                throw;
            }
        }
    }
}
