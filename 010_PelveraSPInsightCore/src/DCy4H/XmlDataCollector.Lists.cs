/*
 * Reads one list's exported XML description into a List model, including its child collections.
 * AddListtoDataBase takes site-level identifiers and list properties from fixed element names,
 * replacing null results with empty strings. It then passes the document-level navigator to helper
 * methods in this partial class to fill each child collection. GetListUserCustomActions is one of
 * those helpers: it lists custom-action Id elements and rebuilds each action through per-field
 * queries keyed on that Id. Both methods log exceptions raised inside their try blocks and return
 * what they built up to that point, so callers get a partial object rather than an error.
 */
using System;
using System.Collections.Generic;
using System.Xml.XPath;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;
using List = Pelvera.SPInsight.Core.Models.DataModels.List;

namespace DCy4H
{
    internal partial class XmlDataCollector : IDataCollector
    {
        /// <summary>
        /// Works in three stages: site-level identifiers searched anywhere in the document, list
        /// properties read from children of a List element, then child collections filled by
        /// helpers. The same object is returned whether or not an exception occurred. A caller can
        /// tell a complete result from one cut short by a parse failure only by checking which
        /// properties are still unset.
        /// </summary>
        public List AddListtoDataBase(XPathDocument document)
        {
            // Created outside the try, so a null document raises here and reaches the caller
            // instead of being logged below.
            XPathNavigator xpathNavigator = document.CreateNavigator();
            // Allocated before the try so the return at the end always has an object to hand back,
            // even when reading fails on the first property.
            List list = new List();
            try
            {
                // Prefix for list-scoped queries: "//List/" plus "Title" gives "//List/Title",
                // which matches a Title element that is a direct child of any List element. The
                // four site-level values just below use a bare "//" instead and match at any
                // depth.
                string route = "//List/";
                // Every string property follows this pattern: where GetValue yields null, the
                // property gets an empty string, so this code path never leaves these properties
                // null. The query runs a second time when the first result was not null.
                list.SiteUrl = ((xpathNavigator.GetValue("//SiteUrl") != null) ? xpathNavigator.GetValue("//SiteUrl") : "");
                list.SiteCollectionUrl = ((xpathNavigator.GetValue("//SiteCollectionUrl") != null) ? xpathNavigator.GetValue("//SiteCollectionUrl") : "");
                list.SiteCollectionID = ((xpathNavigator.GetValue("//SiteCollectionID") != null) ? xpathNavigator.GetValue("//SiteCollectionID") : "");
                // The only integer conversion among the scalar reads. A missing JID falls back to
                // "0" and gives 0, and a JID of "42" gives 42. Text that is not a whole number,
                // including an empty string, or a value beyond the Int32 range makes
                // Convert.ToInt32 throw, and the catch then leaves every later property at its
                // default.
                list.JobId = Convert.ToInt32((xpathNavigator.GetValue("//JID") != null) ? xpathNavigator.GetValue("//JID") : "0");
                // From here on, flag-like and count-like values such as AllowDeletion,
                // FoldersCount and ItemCount are stored as raw text without parsing. Unexpected
                // content in them therefore cannot stop the method.
                list.AlertTemplate = ((xpathNavigator.GetValue(route + "AlertTemplate") != null) ? xpathNavigator.GetValue(route + "AlertTemplate") : "");
                list.AllowContentTypes = ((xpathNavigator.GetValue(route + "AllowContentTypes") != null) ? xpathNavigator.GetValue(route + "AllowContentTypes") : "");
                list.AllowDeletion = ((xpathNavigator.GetValue(route + "AllowDeletion") != null) ? xpathNavigator.GetValue(route + "AllowDeletion") : "");
                list.AllowEveryoneViewItems = ((xpathNavigator.GetValue(route + "AllowEveryoneViewItems") != null) ? xpathNavigator.GetValue(route + "AllowEveryoneViewItems") : "");
                list.AllowMultiResponses = ((xpathNavigator.GetValue(route + "AllowMultiResponses") != null) ? xpathNavigator.GetValue(route + "AllowMultiResponses") : "");
                list.AllowRssFeeds = ((xpathNavigator.GetValue(route + "AllowRssFeeds") != null) ? xpathNavigator.GetValue(route + "AllowRssFeeds") : "");
                list.AllRolesForCurrentUser = ((xpathNavigator.GetValue(route + "AllRolesForCurrentUser") != null) ? xpathNavigator.GetValue(route + "AllRolesForCurrentUser") : "");
                list.Author = ((xpathNavigator.GetValue(route + "Author") != null) ? xpathNavigator.GetValue(route + "Author") : "");
                list.BaseType = ((xpathNavigator.GetValue(route + "BaseType") != null) ? xpathNavigator.GetValue(route + "BaseType") : "");
                list.CanReceiveEmail = ((xpathNavigator.GetValue(route + "CanReceiveEmail") != null) ? xpathNavigator.GetValue(route + "CanReceiveEmail") : "");
                list.ContentTypesEnabled = ((xpathNavigator.GetValue(route + "ContentTypesEnabled") != null) ? xpathNavigator.GetValue(route + "ContentTypesEnabled") : "");
                list.DefaultDisplayFormUrl = ((xpathNavigator.GetValue(route + "DefaultDisplayFormUrl") != null) ? xpathNavigator.GetValue(route + "DefaultDisplayFormUrl") : "");
                list.DefaultEditFormUrl = ((xpathNavigator.GetValue(route + "DefaultEditFormUrl") != null) ? xpathNavigator.GetValue(route + "DefaultEditFormUrl") : "");
                // Unlike the other properties, this one is converted to bool, so presence is
                // tested with SelectSingleNode before the value is parsed.
                if (xpathNavigator.SelectSingleNode(route + "DefaultItemOpenUseListSetting") != null)
                {
                    // Convert.ToBoolean accepts "true" or "false" in any letter case and ignores
                    // surrounding whitespace. "1", "yes" or an empty element throw
                    // FormatException, which jumps to the catch and skips every property after
                    // this one.
                    list.DefaultItemOpenUseListSetting = Convert.ToBoolean(xpathNavigator.GetValue(route + "DefaultItemOpenUseListSetting"));
                }
                else
                {
                    // An absent element reads as false rather than raising.
                    list.DefaultItemOpenUseListSetting = false;
                }
                list.DefaultNewFormUrl = ((xpathNavigator.GetValue(route + "DefaultNewFormUrl") != null) ? xpathNavigator.GetValue(route + "DefaultNewFormUrl") : "");
                list.DefaultViewUrl = ((xpathNavigator.GetValue(route + "DefaultViewUrl") != null) ? xpathNavigator.GetValue(route + "DefaultViewUrl") : "");
                list.Direction = ((xpathNavigator.GetValue(route + "Direction") != null) ? xpathNavigator.GetValue(route + "Direction") : "");
                list.DisableGridEditing = ((xpathNavigator.GetValue(route + "DisableGridEditing") != null) ? xpathNavigator.GetValue(route + "DisableGridEditing") : "");
                list.DraftVersionVisibility = ((xpathNavigator.GetValue(route + "DraftVersionVisibility") != null) ? xpathNavigator.GetValue(route + "DraftVersionVisibility") : "");
                list.EmailAlias = ((xpathNavigator.GetValue(route + "EmailAlias") != null) ? xpathNavigator.GetValue(route + "EmailAlias") : "");
                list.EmailNotificationEnabled = ((xpathNavigator.GetValue(route + "EmailNotificationEnabled") != null) ? xpathNavigator.GetValue(route + "EmailNotificationEnabled") : "");
                list.EnableAttachments = ((xpathNavigator.GetValue(route + "EnableAttachments") != null) ? xpathNavigator.GetValue(route + "EnableAttachments") : "");
                list.ListDeployedWithDependentList = ((xpathNavigator.GetValue(route + "ListDeployedWithDependentList") != null) ? xpathNavigator.GetValue(route + "ListDeployedWithDependentList") : "");
                list.EnableFolderCreation = ((xpathNavigator.GetValue(route + "EnableFolderCreation") != null) ? xpathNavigator.GetValue(route + "EnableFolderCreation") : "");
                list.EnableMinorVersions = ((xpathNavigator.GetValue(route + "EnableMinorVersions") != null) ? xpathNavigator.GetValue(route + "EnableMinorVersions") : "");
                list.ContentApprovalEnabled = ((xpathNavigator.GetValue(route + "ContentApprovalEnabled") != null) ? xpathNavigator.GetValue(route + "ContentApprovalEnabled") : "");
                list.EnablePeopleSelector = ((xpathNavigator.GetValue(route + "EnablePeopleSelector") != null) ? xpathNavigator.GetValue(route + "EnablePeopleSelector") : "");
                list.EnableResourceSelector = ((xpathNavigator.GetValue(route + "EnableResourceSelector") != null) ? xpathNavigator.GetValue(route + "EnableResourceSelector") : "");
                list.EnableSchemaCaching = ((xpathNavigator.GetValue(route + "EnableSchemaCaching") != null) ? xpathNavigator.GetValue(route + "EnableSchemaCaching") : "");
                list.RSSSyndicationEnabled = ((xpathNavigator.GetValue(route + "RSSSyndicationEnabled") != null) ? xpathNavigator.GetValue(route + "RSSSyndicationEnabled") : "");
                list.EnableThrottling = ((xpathNavigator.GetValue(route + "EnableThrottling") != null) ? xpathNavigator.GetValue(route + "EnableThrottling") : "");
                list.VersioningEnabled = ((xpathNavigator.GetValue(route + "VersioningEnabled") != null) ? xpathNavigator.GetValue(route + "VersioningEnabled") : "");
                list.EnforceDataValidation = ((xpathNavigator.GetValue(route + "EnforceDataValidation") != null) ? xpathNavigator.GetValue(route + "EnforceDataValidation") : "");
                list.EntityTypeName = ((xpathNavigator.GetValue(route + "EntityTypeName") != null) ? xpathNavigator.GetValue(route + "EntityTypeName") : "");
                list.ExcludeFromTemplate = ((xpathNavigator.GetValue(route + "ExcludeFromTemplate") != null) ? xpathNavigator.GetValue(route + "ExcludeFromTemplate") : "");
                list.FetchPropertyBagForListView = ((xpathNavigator.GetValue(route + "FetchPropertyBagForListView") != null) ? xpathNavigator.GetValue(route + "FetchPropertyBagForListView") : "");
                list.FoldersCount = ((xpathNavigator.GetValue(route + "FoldersCount") != null) ? xpathNavigator.GetValue(route + "FoldersCount") : "");
                list.ForceCheckout = ((xpathNavigator.GetValue(route + "ForceCheckout") != null) ? xpathNavigator.GetValue(route + "ForceCheckout") : "");
                list.ForceDefaultContentType = ((xpathNavigator.GetValue(route + "ForceDefaultContentType") != null) ? xpathNavigator.GetValue(route + "ForceDefaultContentType") : "");
                list.FormsCount = ((xpathNavigator.GetValue(route + "FormsCount") != null) ? xpathNavigator.GetValue(route + "FormsCount") : "");
                list.HasExternalDataSource = ((xpathNavigator.GetValue(route + "HasExternalDataSource") != null) ? xpathNavigator.GetValue(route + "HasExternalDataSource") : "");
                list.HasUniqueRoleAssignments = ((xpathNavigator.GetValue(route + "HasUniqueRoleAssignments") != null) ? xpathNavigator.GetValue(route + "HasUniqueRoleAssignments") : "");
                list.Hidden = ((xpathNavigator.GetValue(route + "Hidden") != null) ? xpathNavigator.GetValue(route + "Hidden") : "");
                list.ID = ((xpathNavigator.GetValue(route + "ID") != null) ? xpathNavigator.GetValue(route + "ID") : "");
                // ListId mirrors ID, so both hold the same text, including the empty string when
                // no ID element exists.
                list.ListId = list.ID;
                list.ImageUrl = ((xpathNavigator.GetValue(route + "ImageUrl") != null) ? xpathNavigator.GetValue(route + "ImageUrl") : "");
                list.IsInformationRightsManagementEnabled = ((xpathNavigator.GetValue(route + "IsInformationRightsManagementEnabled") != null) ? xpathNavigator.GetValue(route + "IsInformationRightsManagementEnabled") : "");
                list.IsInformationRightsManagementExpired = ((xpathNavigator.GetValue(route + "IsInformationRightsManagementExpired") != null) ? xpathNavigator.GetValue(route + "IsInformationRightsManagementExpired") : "");
                list.IsInformationRightsManagementRejectionEnabled = ((xpathNavigator.GetValue(route + "IsInformationRightsManagementRejectionEnabled") != null) ? xpathNavigator.GetValue(route + "IsInformationRightsManagementRejectionEnabled") : "");
                list.IsApplicationList = ((xpathNavigator.GetValue(route + "IsApplicationList") != null) ? xpathNavigator.GetValue(route + "IsApplicationList") : "");
                list.IsSiteAssetsLibrary = ((xpathNavigator.GetValue(route + "IsSiteAssetsLibrary") != null) ? xpathNavigator.GetValue(route + "IsSiteAssetsLibrary") : "");
                list.IsThrottled = ((xpathNavigator.GetValue(route + "IsThrottled") != null) ? xpathNavigator.GetValue(route + "IsThrottled") : "");
                list.ItemCount = ((xpathNavigator.GetValue(route + "ItemCount") != null) ? xpathNavigator.GetValue(route + "ItemCount") : "");
                list.LastItemDeletedDate = ((xpathNavigator.GetValue(route + "LastItemDeletedDate") != null) ? xpathNavigator.GetValue(route + "LastItemDeletedDate") : "");
                list.LastItemModifiedDate = ((xpathNavigator.GetValue(route + "LastItemModifiedDate") != null) ? xpathNavigator.GetValue(route + "LastItemModifiedDate") : "");
                list.ListItemEntityTypeFullName = ((xpathNavigator.GetValue(route + "ListItemEntityTypeFullName") != null) ? xpathNavigator.GetValue(route + "ListItemEntityTypeFullName") : "");
                list.MajorVersionLimit = ((xpathNavigator.GetValue(route + "MajorVersionLimit") != null) ? xpathNavigator.GetValue(route + "MajorVersionLimit") : "");
                list.MajorWithMinorVersionsLimit = ((xpathNavigator.GetValue(route + "MajorWithMinorVersionsLimit") != null) ? xpathNavigator.GetValue(route + "MajorWithMinorVersionsLimit") : "");
                list.MobileDefaultDisplayFormUrl = ((xpathNavigator.GetValue(route + "MobileDefaultDisplayFormUrl") != null) ? xpathNavigator.GetValue(route + "MobileDefaultDisplayFormUrl") : "");
                list.MobileDefaultEditFormUrl = ((xpathNavigator.GetValue(route + "MobileDefaultEditFormUrl") != null) ? xpathNavigator.GetValue(route + "MobileDefaultEditFormUrl") : "");
                list.MobileDefaultNewFormUrl = ((xpathNavigator.GetValue(route + "MobileDefaultNewFormUrl") != null) ? xpathNavigator.GetValue(route + "MobileDefaultNewFormUrl") : "");
                list.MobileDefaultView = ((xpathNavigator.GetValue(route + "MobileDefaultView") != null) ? xpathNavigator.GetValue(route + "MobileDefaultView") : "");
                list.MobileDefaultViewUrl = ((xpathNavigator.GetValue(route + "MobileDefaultViewUrl") != null) ? xpathNavigator.GetValue(route + "MobileDefaultViewUrl") : "");
                list.IsListInWokspaceSiteContainsMultipleInstance = ((xpathNavigator.GetValue(route + "IsListInWokspaceSiteContainsMultipleInstance") != null) ? xpathNavigator.GetValue(route + "IsListInWokspaceSiteContainsMultipleInstance") : "");
                list.NavigateForFormsPages = ((xpathNavigator.GetValue(route + "NavigateForFormsPages") != null) ? xpathNavigator.GetValue(route + "NavigateForFormsPages") : "");
                list.NeedUpdateSiteClientTag = ((xpathNavigator.GetValue(route + "NeedUpdateSiteClientTag") != null) ? xpathNavigator.GetValue(route + "NeedUpdateSiteClientTag") : "");
                list.NoCrawl = ((xpathNavigator.GetValue(route + "NoCrawl") != null) ? xpathNavigator.GetValue(route + "NoCrawl") : "");
                list.IsAppearsInQuickLaunch = ((xpathNavigator.GetValue(route + "IsAppearsInQuickLaunch") != null) ? xpathNavigator.GetValue(route + "IsAppearsInQuickLaunch") : "");
                list.IsReorderItemsEnabled = ((xpathNavigator.GetValue(route + "IsReorderItemsEnabled") != null) ? xpathNavigator.GetValue(route + "IsReorderItemsEnabled") : "");
                list.ParentWeb = ((xpathNavigator.GetValue(route + "ParentWeb") != null) ? xpathNavigator.GetValue(route + "ParentWeb") : "");
                list.ParentWebID = ((xpathNavigator.GetValue(route + "ParentWebID") != null) ? xpathNavigator.GetValue(route + "ParentWebID") : "");
                list.ParentWebUrl = ((xpathNavigator.GetValue(route + "ParentWebUrl") != null) ? xpathNavigator.GetValue(route + "ParentWebUrl") : "");
                list.ReadOnlyUI = ((xpathNavigator.GetValue(route + "ReadOnlyUI") != null) ? xpathNavigator.GetValue(route + "ReadOnlyUI") : "");
                list.ReadSecuritySettings = ((xpathNavigator.GetValue(route + "ReadSecuritySettings") != null) ? xpathNavigator.GetValue(route + "ReadSecuritySettings") : "");
                list.RequestAccessEnabled = ((xpathNavigator.GetValue(route + "RequestAccessEnabled") != null) ? xpathNavigator.GetValue(route + "RequestAccessEnabled") : "");
                list.IsRestrictedToAccessTemplate = ((xpathNavigator.GetValue(route + "IsRestrictedToAccessTemplate") != null) ? xpathNavigator.GetValue(route + "IsRestrictedToAccessTemplate") : "");
                list.IsRestrictUserUpdates = ((xpathNavigator.GetValue(route + "IsRestrictUserUpdates") != null) ? xpathNavigator.GetValue(route + "IsRestrictUserUpdates") : "");
                list.RootFolder = ((xpathNavigator.GetValue(route + "RootFolder") != null) ? xpathNavigator.GetValue(route + "RootFolder") : "");
                list.RootWebOnly = ((xpathNavigator.GetValue(route + "RootWebOnly") != null) ? xpathNavigator.GetValue(route + "RootWebOnly") : "");
                list.IsServerTemplateFolderCreationEnabled = ((xpathNavigator.GetValue(route + "IsServerTemplateFolderCreationEnabled") != null) ? xpathNavigator.GetValue(route + "IsServerTemplateFolderCreationEnabled") : "");
                list.ShowUser = ((xpathNavigator.GetValue(route + "ShowUser") != null) ? xpathNavigator.GetValue(route + "ShowUser") : "");
                list.SmsAlertTemplate = ((xpathNavigator.GetValue(route + "SmsAlertTemplate") != null) ? xpathNavigator.GetValue(route + "SmsAlertTemplate") : "");
                list.Title = ((xpathNavigator.GetValue(route + "Title") != null) ? xpathNavigator.GetValue(route + "Title") : "");
                list.TitleResource = ((xpathNavigator.GetValue(route + "TitleResource") != null) ? xpathNavigator.GetValue(route + "TitleResource") : "");
                list.UseFormsForDisplay = ((xpathNavigator.GetValue(route + "UseFormsForDisplay") != null) ? xpathNavigator.GetValue(route + "UseFormsForDisplay") : "");
                list.ValidationFormula = ((xpathNavigator.GetValue(route + "ValidationFormula") != null) ? xpathNavigator.GetValue(route + "ValidationFormula") : "");
                list.ValidationMessage = ((xpathNavigator.GetValue(route + "ValidationMessage") != null) ? xpathNavigator.GetValue(route + "ValidationMessage") : "");
                list.Version = ((xpathNavigator.GetValue(route + "Version") != null) ? xpathNavigator.GetValue(route + "Version") : "");
                list.WriteSecuritySettings = ((xpathNavigator.GetValue(route + "WriteSecuritySettings") != null) ? xpathNavigator.GetValue(route + "WriteSecuritySettings") : "");
                // Child collections are built only after all scalar properties are set. Each
                // helper gets the document-level navigator rather than one positioned on the List
                // element, so the queries inside each helper set their own scope;
                // GetListUserCustomActions, for example, searches the whole document.
                list.ListContentTypes = this.GetContentTypes(xpathNavigator);
                // The only helper that also receives the model. By this point every scalar
                // property, including ID, ListId, JobId and the site URLs, has already been
                // assigned, so it sees a filled-in object.
                list.ListPermissions = this.GetListPermissions(xpathNavigator, list);
                list.ListWebParts = this.GetListWebPart(xpathNavigator);
                list.ListFields = this.GetFields(xpathNavigator);
                list.ListEventReceivers = this.GetEventReceivers(xpathNavigator);
                list.ListForms = this.GetForms(xpathNavigator);
                list.ListViews = this.GetViews(xpathNavigator);
                list.ListWorkflowAssociations = this.GetWorkflowAssociations(xpathNavigator);
                list.ListUserCustomActions = this.GetListUserCustomActions(xpathNavigator);
                // GetListUserCustomActions catches its own exceptions, so a failure inside it
                // yields a shorter collection rather than stopping this sequence of helper calls.
                list.ListPermissionLevels = this.GetListPermissionLevel(xpathNavigator);
            }
            catch (Exception ex)
            {
                // Logs under the source name "StorageManager", using the inner exception's message
                // when there is one and otherwise the exception's own. The exception is not
                // rethrown, so execution continues to the return below.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "AddListtoDataBase", (ex.InnerException ?? ex).Message);
            }
            // Values assigned before a failure are kept; properties not reached keep whatever
            // defaults the List type gives them.
            return list;
        }

        /// <summary>
        /// Rebuilds each custom action in two steps: it first lists the Id values, then queries the
        /// document once per field with a predicate on that Id. The Id is the key that ties an
        /// action's fields together.
        /// </summary>
        private List<UserCustomAction> GetListUserCustomActions(XPathNavigator navigator)
        {
            // Returned even when an exception occurs, holding only the actions completed before
            // it. An empty list means no Id elements were found or the first action failed.
            List<UserCustomAction> list = new List<UserCustomAction>();
            try
            {
                // The path starts with "//", so Id children of UserCustomAction elements anywhere
                // in the document are collected, not only those under a List element.
                XPathNodeIterator nodes = navigator.Select("//UserCustomAction/Id");
                foreach (XPathNavigator e in nodes)
                {
                    UserCustomAction action = new UserCustomAction();
                    // Concatenating e calls XPathNavigator.ToString, which returns the node's
                    // text, so an Id of "abc" produces the query
                    // "//UserCustomAction[Id='abc']/Group". If two actions share an Id, both
                    // iterations build identical queries and so add two identical objects.
                    action.Group = navigator.GetValue("//UserCustomAction[Id='" + e + "']/Group");
                    // Taken directly from the iterated node, so it is the only field not fetched
                    // through a separate query.
                    action.Id = e.Value;
                    action.ImageUrl = navigator.GetValue("//UserCustomAction[Id='" + e + "']/ImageUrl");
                    action.Location = navigator.GetValue("//UserCustomAction[Id='" + e + "']/Location");
                    action.Name = navigator.GetValue("//UserCustomAction[Id='" + e + "']/Name");
                    action.RegistrationId = navigator.GetValue("//UserCustomAction[Id='" + e + "']/RegistrationId");
                    action.RegistrationType = navigator.GetValue("//UserCustomAction[Id='" + e + "']/RegistrationType");
                    action.Rights = navigator.GetValue("//UserCustomAction[Id='" + e + "']/Rights");
                    action.Scope = navigator.GetValue("//UserCustomAction[Id='" + e + "']/Scope");
                    action.ScriptSrc = navigator.GetValue("//UserCustomAction[Id='" + e + "']/ScriptSrc");
                    // Sequence, like Rights and RegistrationType, is kept as text exactly as it
                    // appears in the XML; no numeric conversion happens here.
                    action.Sequence = navigator.GetValue("//UserCustomAction[Id='" + e + "']/Sequence");
                    action.Title = navigator.GetValue("//UserCustomAction[Id='" + e + "']/Title");
                    action.Url = navigator.GetValue("//UserCustomAction[Id='" + e + "']/Url");
                    // Unlike AddListtoDataBase, these assignments have no empty-string fallback,
                    // so when an element is missing the field gets whatever GetValue returns for
                    // it.
                    action.VersionOfUserCustomAction = navigator.GetValue("//UserCustomAction[Id='" + e + "']/VersionOfUserCustomAction");
                    // Actions are appended in the document order of their Id elements, which is
                    // the order in which Select returns them.
                    list.Add(action);
                }
            }
            catch (Exception ex)
            {
                // Logged with the inner or outer message and not rethrown, so AddListtoDataBase
                // still receives a list and goes on to the next helper.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetUserCustomActions", (ex.InnerException ?? ex).Message);
            }
            // Handed back to AddListtoDataBase, which stores it as ListUserCustomActions.
            return list;
        }
    }
}
