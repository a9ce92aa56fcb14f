/*
 * Turns crawled XML documents into model objects for the XmlDataCollector. AddWebtoDataBase reads
 * one Web's scalar settings through XPath lookups, then passes the document navigator to section
 * parsers for features, templates, columns, web parts, content types, users, permissions,
 * workflows, groups and permission levels. AddListItemMetaData builds a ListContentMetaData for
 * each ListItemMetaData element and pairs it by position with the raw XML of a MetaData element.
 * Exceptions raised inside their try blocks are logged through the shared error log or swallowed,
 * and whatever was built up to that point is returned.
 */
using System;
using System.Collections.Generic;
using System.Xml.XPath;
using System.Linq;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core;
using Pelvera.Windows.Application.Logging;
namespace DCy4H
{
    internal partial class XmlDataCollector : IDataCollector
    {
       
        /// <summary>
        /// Builds a Web model from a crawled web document. Scalar properties are filled first, then
        /// the collection properties from the section parsers. The first exception stops all
        /// further filling, so every property after the failing one keeps its default value.
        /// </summary>
        public Web AddWebtoDataBase(XPathDocument document)
        {
            // Created before the try so the partly filled object can still be returned after a
            // failure.
            Web web = new Web();
            // Sits outside the try, so an exception from creating the navigator (for example a
            // null document) reaches the caller rather than the log.
            XPathNavigator nav = document.CreateNavigator();
            try
            {
                // Joined with a bare name such as "Alerts", this gives "//Web/Alerts", a direct
                // child of any Web element. At the JobId line the extra slash gives
                // "//Web//JobId", which matches a JobId at any depth below a Web.
                String xpath = "//Web/";
                // These three paths have no Web prefix, so they match SiteUrl, SiteCollectionUrl
                // and SiteCollectionID elements anywhere in the document.
                web.SiteUrl = nav.GetValue("//SiteUrl");
                web.SiteCollectionUrl = nav.GetValue("//SiteCollectionUrl");
                web.SiteCollectionID = nav.GetValue("//SiteCollectionID");
                // Convert.ToInt32 turns a null string into 0 and throws FormatException on
                // non-numeric text; that exception jumps to the catch and skips every later
                // assignment.
                web.JobId = Convert.ToInt32(nav.GetValue(xpath + "/JobId"));
                web.Alerts = nav.GetValue(xpath + "Alerts");
                web.AllowAutomaticASPXPageIndexing = nav.GetValue(xpath + "AllowAutomaticASPXPageIndexing");
                web.AllowDesignerForCurrentUser = nav.GetValue(xpath + "AllowDesignerForCurrentUser");
                web.AllowMasterPageEditingForCurrentUser = nav.GetValue(xpath + "AllowMasterPageEditingForCurrentUser");
                web.AllowRevertFromTemplateForCurrentUser = nav.GetValue(xpath + "AllowRevertFromTemplateForCurrentUser");
                web.AllowRssFeeds = nav.GetValue(xpath + "AllowRssFeeds");
                web.AllowUnsafeUpdates = nav.GetValue(xpath + "AllowUnsafeUpdates");
                web.AllRolesForCurrentUser = nav.GetValue(xpath + "AllRolesForCurrentUser");
                web.AllUsers = nav.GetValue(xpath + "AllUsers");
                web.AllWebTemplatesAllowed = nav.GetValue(xpath + "AllWebTemplatesAllowed");
                web.AlternateCssUrl = nav.GetValue(xpath + "AlternateCssUrl");
                web.AlternateHeader = nav.GetValue(xpath + "AlternateHeader");
                web.AnonymousPermMask64 = nav.GetValue(xpath + "AnonymousPermMask64");
                web.AnonymousState = nav.GetValue(xpath + "AnonymousState");
                web.AppDatabaseName = nav.GetValue(xpath + "AppDatabaseName");
                web.AppDatabaseServerReferenceId = nav.GetValue(xpath + "AppDatabaseServerReferenceId");
                web.AppDatabaseTargetApplicationId = nav.GetValue(xpath + "AppDatabaseTargetApplicationId");
                web.AppInstanceId = nav.GetValue(xpath + "AppInstanceId");
                web.ASPXPageIndexed = nav.GetValue(xpath + "ASPXPageIndexed");
                web.ASPXPageIndexMode = nav.GetValue(xpath + "ASPXPageIndexMode");
                web.AssociatedGroups = nav.GetValue(xpath + "AssociatedGroups");
                web.AssociatedMemberGroup = nav.GetValue(xpath + "AssociatedMemberGroup");
                web.AssociatedOwnerGroup = nav.GetValue(xpath + "AssociatedOwnerGroup");
                web.AssociatedVisitorGroup = nav.GetValue(xpath + "AssociatedVisitorGroup");
                web.Audit = nav.GetValue(xpath + "Audit");
                web.Author = nav.GetValue(xpath + "Author");
                web.AvailableFields = nav.GetValue(xpath + "AvailableFields");
                web.CacheAllSchema = nav.GetValue(xpath + "CacheAllSchema");
                web.ClientFormWebDataCount = nav.GetValue(xpath + "ClientFormWebDataCount");
                web.ClientTag = nav.GetValue(xpath + "ClientTag");
                web.Configuration = nav.GetValue(xpath + "Configuration");
                web.Created = nav.GetValue(xpath + "Created");
                web.CurrencyLocaleID = nav.GetValue(xpath + "CurrencyLocaleID");
                web.CurrentChangeToken = nav.GetValue(xpath + "CurrentChangeToken");
                web.CurrentUser = nav.GetValue(xpath + "CurrentUser");
                web.CustomJavaScriptFileUrl = nav.GetValue(xpath + "CustomJavaScriptFileUrl");
                web.CustomMasterUrl = nav.GetValue(xpath + "CustomMasterUrl");
                web.CustomUploadPage = nav.GetValue(xpath + "CustomUploadPage");
                web.DescriptionResource = nav.GetValue(xpath + "DescriptionResource");
                web.Description = nav.GetValue(xpath + "Description");
                web.DocTemplates = nav.GetValue(xpath + "DocTemplates");
                web.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled = nav.GetValue(xpath + "DocumentLibraryCalloutOfficeWebAppPreviewersDisabled");
                web.EffectivePresenceEnabled = nav.GetValue(xpath + "EffectivePresenceEnabled");
                web.EnableMinimalDownload = nav.GetValue(xpath + "EnableMinimalDownload");
                web.EventReceivers = nav.GetValue(xpath + "EventReceivers");
                web.ExcludeFromOfflineClient = nav.GetValue(xpath + "ExcludeFromOfflineClient");
                web.ExecuteUrl = nav.GetValue(xpath + "ExecuteUrl");
                web.Exists = nav.GetValue(xpath + "Exists");
                web.FeatureDefinitions = nav.GetValue(xpath + "FeatureDefinitions");
                web.FieldTypeDefinitionCollection = nav.GetValue(xpath + "FieldTypeDefinitionCollection");
                web.FileDialogPostProcessorId = nav.GetValue(xpath + "FileDialogPostProcessorId");
                web.Files = nav.GetValue(xpath + "Files");
                web.FirstUniqueAncestorWeb = nav.GetValue(xpath + "FirstUniqueAncestorWeb");
                web.FirstUniqueRoleDefinitionWeb = nav.GetValue(xpath + "FirstUniqueRoleDefinitionWeb");
                web.Folders = nav.GetValue(xpath + "Folders");
                web.HasUniqueRoleAssignments = nav.GetValue(xpath + "HasUniqueRoleAssignments");
                web.HasUniqueRoleDefinitions = nav.GetValue(xpath + "HasUniqueRoleDefinitions");
                web.HideSiteContentsLink = nav.GetValue(xpath + "HideSiteContentsLink");
                web.ID = nav.GetValue(xpath + "ID");
                web.IncludeSupportingFolders = nav.GetValue(xpath + "IncludeSupportingFolders");
                web.IndexedPropertyKeys = nav.GetValue(xpath + "IndexedPropertyKeys");
                web.IsADAccountCreationMode = nav.GetValue(xpath + "IsADAccountCreationMode");
                web.IsADEmailEnabled = nav.GetValue(xpath + "IsADEmailEnabled");
                web.IsAppWeb = nav.GetValue(xpath + "IsAppWeb");
                web.IsMultilingual = nav.GetValue(xpath + "IsMultilingual");
                web.IsRootWeb = nav.GetValue(xpath + "IsRootWeb");
                web.Language = nav.GetValue(xpath + "Language");
                web.LastItemModifiedDate = nav.GetValue(xpath + "LastItemModifiedDate");
                web.Lists = nav.GetValue(xpath + "Lists");
                web.ListTemplates = nav.GetValue(xpath + "ListTemplates");
                web.Locale = nav.GetValue(xpath + "Locale");
                web.MasterPageReferenceEnabled = nav.GetValue(xpath + "MasterPageReferenceEnabled");
                web.MasterUrl = nav.GetValue(xpath + "MasterUrl");
                web.Modules = nav.GetValue(xpath + "Modules");
                web.Name = nav.GetValue(xpath + "Name");
                web.NoCrawl = nav.GetValue(xpath + "NoCrawl");
                web.NonHostHeaderUrl = nav.GetValue(xpath + "NonHostHeaderUrl");
                web.OverwriteTranslationsOnChange = nav.GetValue(xpath + "OverwriteTranslationsOnChange");
                web.ParentWebId = nav.GetValue(xpath + "ParentWebId");
                web.ParserEnabled = nav.GetValue(xpath + "ParserEnabled");
                web.PortalMember = nav.GetValue(xpath + "PortalMember");
                web.PortalName = nav.GetValue(xpath + "PortalName");
                web.PortalSubscriptionUrl = nav.GetValue(xpath + "PortalSubscriptionUrl");
                web.PortalUrl = nav.GetValue(xpath + "PortalUrl");
                web.PresenceEnabled = nav.GetValue(xpath + "PresenceEnabled");
                web.Provisioned = nav.GetValue(xpath + "Provisioned");
                web.QuickLaunchEnabled = nav.GetValue(xpath + "QuickLaunchEnabled");
                web.ItemsInRecycleBin = nav.GetValue(xpath + "ItemsInRecycleBin");
                web.QuickLaunchEnabled = nav.GetValue(xpath + "QuickLaunchEnabled");
                web.RecycleBinEnabled = nav.GetValue(xpath + "RecycleBinEnabled");
                web.RegionalSettingsCalendarType = nav.GetValue(xpath + "RegionalSettingsCalendarType");
                web.RegionalSettingsDateFormat = nav.GetValue(xpath + "RegionalSettingsDateFormat");
                web.RegionalSettingsInstalledLanguages = nav.GetValue(xpath + "RegionalSettingsInstalledLanguages");
                web.RequestAccessEmail = nav.GetValue(xpath + "RequestAccessEmail");
                web.RequestAccessEnabled = nav.GetValue(xpath + "RequestAccessEnabled");
                web.RequireDynamicCanary = nav.GetValue(xpath + "RequireDynamicCanary");
                web.RootFolder = nav.GetValue(xpath + "RootFolder");
                web.SaveSiteAsTemplateEnabled = nav.GetValue(xpath + "SaveSiteAsTemplateEnabled");
                web.ServerRelativeUrl = nav.GetValue(xpath + "ServerRelativeUrl");
                web.ShowUrlStructureForCurrentUser = nav.GetValue(xpath + "ShowUrlStructureForCurrentUser");
                // Site is the only scalar parsed as a Guid. new Guid throws on null or malformed
                // text, which leaves the remaining properties and all collections unset.
                web.Site = new Guid(nav.GetValue(xpath + "Site"));
                web.SiteAdministrators = nav.GetValue(xpath + "SiteAdministrators");
                web.SiteClientTag = nav.GetValue(xpath + "SiteClientTag");
                web.SiteLogoDescription = nav.GetValue(xpath + "SiteLogoDescription");
                web.SiteLogoUrl = nav.GetValue(xpath + "SiteLogoUrl");
                web.SiteUserInfoList = nav.GetValue(xpath + "SiteUserInfoList");
                web.SyndicationEnabled = nav.GetValue(xpath + "SyndicationEnabled");
                web.ThemedCssFolderUrl = nav.GetValue(xpath + "ThemedCssFolderUrl");
                web.Title = nav.GetValue(xpath + "Title");
                web.TreeViewEnabled = nav.GetValue(xpath + "TreeViewEnabled");
                web.UICulture = nav.GetValue(xpath + "UICulture");
                web.UIVersion = nav.GetValue(xpath + "UIVersion");
                web.Url = nav.GetValue(xpath + "Url");
                web.UserCustomActions = nav.GetValue(xpath + "UserCustomActions");
                web.UserIsSiteAdmin = nav.GetValue(xpath + "UserIsSiteAdmin");
                web.UserIsWebAdmin = nav.GetValue(xpath + "UserIsWebAdmin");
                web.UserResources = nav.GetValue(xpath + "UserResources");
                web.Users = nav.GetValue(xpath + "Users");
                web.ViewStyles = nav.GetValue(xpath + "ViewStyles");
                web.Webs = nav.GetValue(xpath + "Webs");
                web.WebTemplate = nav.GetValue(xpath + "WebTemplate");
                web.WebTemplateId = nav.GetValue(xpath + "WebTemplateId");
                web.WorkflowAssociations = nav.GetValue(xpath + "WorkflowAssociations");
                web.WorkflowTemplates = nav.GetValue(xpath + "WorkflowTemplates");


                // Each parser gets the root navigator rather than the Web node. They run only
                // after every scalar read above has succeeded.
                web.WebFeatures = GetFeatures(nav);
                web.ListTemplate = ParseAllListTemplates(nav);
                web.SiteTemplates = ParseSiteTemplates(nav);
                web.WebFields = GetSiteColumn(nav);
                web.SiteWebParts = GetWebPart(nav);
                web.WebContentTypes = GetWebContentType(nav);
                web.WebContentTypeReport = GetSiteContentTypeReport(nav);
                web.WebUsers = GetUsers(nav);
                web.SitePermissions = GetWebPermissions(nav);
                web.Workflows = GetWorkflows(nav);
                web.WebGroups = ParseGroups(nav);
                web.WebPermissionLevels = GetWebPermissionLevel(nav);
             }
            catch (Exception exception)
            {
                // Logs the inner exception's message when there is one, because it usually holds
                // the underlying cause; otherwise it logs the outer message. Nothing is rethrown.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "AddWebtoDataBase", exception.InnerException != null ? exception.InnerException.Message : exception.Message);
            }
            // The result can be complete or partial; callers cannot tell the two apart from the
            // return value.
            return web;
        }

        /// <summary>
        /// Retrieves the List content META data
        /// </summary>
        /// <returns>
        /// Returns List of ListContentMetaData  objects. 
        /// </returns>
        public List<ListContentMetaData> AddListItemMetaData(XPathDocument document)
        {
            // Declared before the try so both the per-item failures and the outer catch return the
            // items collected so far.
            List<ListContentMetaData> ListItemList = new List<ListContentMetaData>();
            try
            {
                XPathNavigator nav = document.CreateNavigator();
                // Selects every ListItemMetaData element in the document, at any depth.
                XPathNodeIterator ListItems = nav.Select(@"//ListItemMetaData");
                List<string> MetaDataList = new List<string>();
                // All MetaData elements are gathered first as strings in document order. Their
                // position in MetaDataList is the only link to the list items, so item n receives
                // the n-th MetaData.
                XPathNodeIterator metaData = nav.Select(@"//MetaData");
                foreach (XPathNavigator item in metaData)
                    {
                        // If adding an entry fails, it is logged and not added. Every later
                        // MetaData string then sits one index lower than the item it appears
                        // beside.
                        try
                        {
                            // OuterXml includes the MetaData element's own start and end tags, not
                            // just its content.
                            MetaDataList.Add(item.OuterXml);
                    }
                        catch (Exception exception)
                        {
                            Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "AddListItemMetaData", exception.InnerException != null ? exception.InnerException.Message : exception.Message);
                }
                }
                // Position counter that pairs each list item with MetaDataList[i].
                int i = 0;
                foreach (XPathNavigator item in ListItems)
                {
                    try
                    {
                        // A fresh object per element; it is added to the result only after every
                        // read below succeeds.
                        ListContentMetaData ListItem = new ListContentMetaData();
                        // Fields are read through the two-argument GetValue overload, using the
                        // node and an absolute XPath.
                        ListItem.ItemName = GetValue(item, "//ListItemMetaData/ItemName");
                        // JobId and Id go through Convert.ToInt32, and ListId goes through new
                        // Guid. Bad text in any of them throws, and the catch drops this item from
                        // the result.
                        ListItem.JobId = Convert.ToInt32(GetValue(item, "//ListItemMetaData/jobId"));
                        ListItem.webUrl = GetValue(item, "//ListItemMetaData/WebUrl"); ;
                        ListItem.webName = GetValue(item, "//ListItemMetaData/WebTitle"); ;
                        ListItem.ListUrl = GetValue(item, "//ListItemMetaData/ListUrl");
                        ListItem.ListName = GetValue(item, "//ListItemMetaData/ListName");
                        ListItem.ListId = new Guid(GetValue(item, "//ListItemMetaData/ListId"));
                        ListItem.ItemUrl = GetValue(item, "//ListItemMetaData/ItemUrl");
                        ListItem.Id = Convert.ToInt32(GetValue(item, "//ListItemMetaData/Id"));
                        ListItem.ContentType = GetValue(item, "//ListItemMetaData/ContentType");
                        // Indexing past the end throws ArgumentOutOfRangeException, so items
                        // beyond the MetaData count are logged and skipped. For example, with
                        // three list items and two MetaData elements, the third item is dropped.
                        // An empty string leaves MetaData at its default.
                        if (MetaDataList[i] != null && MetaDataList[i] != "")
                        ListItem.MetaData = MetaDataList[i];

                        // CheckSum is optional: it is read only when the Select finds at least one
                        // matching node, and otherwise keeps its default.
                        if (item.Select("//ListItemMetaData/CheckSum").Count > 0)
                            ListItem.CheckSum = GetValue(item, "//ListItemMetaData/CheckSum");
                        ListItem.ModifiedBy = GetValue(item, "//ListItemMetaData/ModifiedBy");
                        ListItem.Modified = GetValue(item, "//ListItemMetaData/Modified");
                        ListItem.CreatedBy = GetValue(item, "//ListItemMetaData/CreatedBy");
                        ListItem.Created = GetValue(item, "//ListItemMetaData/Created");
                        // Reached only when every read above succeeded, so the result never holds
                        // a half-filled item.
                        ListItemList.Add(ListItem);
                    }
                    catch (Exception exception)
                    {
                        // Per-item failures are logged and the loop moves on, so one bad element
                        // does not end processing of the rest.
                        Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "AddListItemMetaData", exception.InnerException != null ? exception.InnerException.Message : exception.Message);
                    }
                    // Incremented outside the try so that a failed item still advances the counter
                    // and later items keep their MetaData pairing.
                    i++;
                }
                return ListItemList;
            }
            catch (Exception)
            {
                // Failures outside the per-item loops, such as a null document reaching
                // CreateNavigator, land here. They are not logged, and the list built so far is
                // returned, which may be empty.
                return ListItemList;
}
            
        }
    }

    
}
