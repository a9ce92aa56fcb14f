/*
 * Turns one collected XML document into lists of model objects: site columns, features, permission
 * levels, permissions, list item metadata and users. Each method takes an XPathNavigator over the
 * whole document, selects the repeating elements it needs, builds one model per match and returns
 * the list. Field, Feature and User entries are keyed: each property is looked up across the whole
 * document through a predicate on the entry's key. The other kinds pass the matched node and a
 * path to GetValue instead. The job id always comes from the document-wide JID element, and no
 * shown method keeps state between calls.
 */
namespace DCy4H
{
	using System;
	using System.Collections.Generic;
	using System.Xml.XPath;
	using Pelvera.SPInsight.Core;
	using Pelvera.SPInsight.Core.Models;
	using Pelvera.SPInsight.Core.Models.DataModels;
	using ErrorLog = Pelvera.Windows.Application.Logging.ErrorLog;

	internal partial class XmlDataCollector : IDataCollector
	{
        /// <summary>
        /// Builds one SiteColumn per Name child of a Field element. Everything sits in a single
        /// try, so the first exception ends the loop and the columns built before it are still
        /// returned.
        /// </summary>
        private List<SiteColumn> GetSiteColumn(XPathNavigator navigator)
        {
            List<SiteColumn> SSiteColumn = new List<SiteColumn>();
            try
            {
                // These Name nodes are the keys. The loop re-queries the document by each key
                // instead of walking the Field node itself.
                XPathNodeIterator colid = navigator.Select("//Field/Name");
                foreach (XPathNavigator eItem in colid)
                {
                    var item = new SiteColumn();
                    // The node's InnerXml is used twice: as the stored Name and as the key in
                    // every predicate below.
                    var id = eItem.InnerXml;
                    // The site, collection and job values come from document-wide paths. Every
                    // column built from one document therefore carries the same values, and they
                    // are read again on each pass.
                    item.SiteUrl = navigator.GetValue("//SiteUrl");
                    item.SiteCollectionUrl = navigator.GetValue("//SiteCollectionUrl");
                    item.SiteCollectionID = navigator.GetValue("//SiteCollectionID");
                    // Convert.ToInt32 throws FormatException on text that is not a whole number.
                    // Here that aborts the whole column list, not just this column.
                    item.JobId = Convert.ToInt32(navigator.GetValue("//JID"));
                    item.Name = id;
                    // The name is inserted as an XPath string literal inside the predicate. Each lookup
                    // selects the first Field whose Name child equals that text.
                    var idLiteral = XPathLiteral(id);
                    item.InternalName = navigator.GetValue("//Field[Name=" + idLiteral + "]/InternalName");
                    item.AllowDeletion = navigator.GetValue("//Field[Name=" + idLiteral + "]/AllowDeletion");
                    item.CalloutMenu = navigator.GetValue("//Field[Name=" + idLiteral + "]/CalloutMenu");
                    item.CalloutMenuAllowed = navigator.GetValue("//Field[Name=" + idLiteral + "]/CalloutMenuAllowed");
                    item.CanBeDeleted = navigator.GetValue("//Field[Name=" + idLiteral + "]/CanBeDeleted");
                    item.DisplayedInEditForm = navigator.GetValue("//Field[Name=" + idLiteral + "]/DisplayedInEditForm");
                    item.IsHiddenThroughUserInterface = navigator.GetValue("//Field[Name=" + idLiteral + "]/IsHiddenThroughUserInterface");
                    item.IsDefaultListField = navigator.GetValue("//Field[Name=" + idLiteral + "]/IsDefaultListField");
                    item.DefaultValue = navigator.GetValue("//Field[Name=" + idLiteral + "]/DefaultValue");
                    item.Description = navigator.GetValue("//Field[Name=" + idLiteral + "]/Description");
                    item.DirectionOfReadingOrder = navigator.GetValue("//Field[Name=" + idLiteral + "]/DirectionOfReadingOrder");
                    item.DisplaySize = navigator.GetValue("//Field[Name=" + idLiteral + "]/DisplaySize");
                    item.EnforceUniqueValues = navigator.GetValue("//Field[Name=" + idLiteral + "]/EnforceUniqueValues");
                    item.EntityPropertyName = navigator.GetValue("//Field[Name=" + idLiteral + "]/EntityPropertyName");
                    item.FieldTypeDefinition = navigator.GetValue("//Field[Name=" + idLiteral + "]/FieldTypeDefinition");
                    item.FieldValueType = navigator.GetValue("//Field[Name=" + idLiteral + "]/FieldValueType");
                    item.Group = navigator.GetValue("//Field[Name=" + idLiteral + "]/Group");
                    item.IsFilterable = navigator.GetValue("//Field[Name=" + idLiteral + "]/IsFilterable");
                    item.FilterableNoRecurrence = navigator.GetValue("//Field[Name=" + idLiteral + "]/FilterableNoRecurrence");
                    item.IsDerivedFromBaseType = navigator.GetValue("//Field[Name=" + idLiteral + "]/IsDerivedFromBaseType");
                    item.Hidden = navigator.GetValue("//Field[Name=" + idLiteral + "]/Hidden");
                    item.Id = navigator.GetValue("//Field[Name=" + idLiteral + "]/Id");
                    item.IsIndexable = navigator.GetValue("//Field[Name=" + idLiteral + "]/IsIndexable");
                    item.IsIndexed = navigator.GetValue("//Field[Name=" + idLiteral + "]/IsIndexed");
                    item.ListItemMenu = navigator.GetValue("//Field[Name=" + idLiteral + "]/ListItemMenu");
                    item.FieldCrawlBySearchEngine = navigator.GetValue("//Field[Name=" + idLiteral + "]/FieldCrawlBySearchEngine");
                    item.ParentList = navigator.GetValue("//Field[Name=" + idLiteral + "]/ParentList");
                    item.IsReadOnlyField = navigator.GetValue("//Field[Name=" + idLiteral + "]/IsReadOnlyField");
                    item.IsFieldRequiredValue = navigator.GetValue("//Field[Name=" + idLiteral + "]/IsFieldRequiredValue");
                    item.Scope = navigator.GetValue("//Field[Name=" + idLiteral + "]/Scope");
                    item.Sortable = navigator.GetValue("//Field[Name=" + idLiteral + "]/Sortable");
                    item.StaticName = navigator.GetValue("//Field[Name=" + idLiteral + "]/StaticName");
                    item.Title = navigator.GetValue("//Field[Name=" + idLiteral + "]/Title");
                    item.Type = navigator.GetValue("//Field[Name=" + idLiteral + "]/Type");
                    item.Version = navigator.GetValue("//Field[Name=" + idLiteral + "]/Version");
                    // The item is added only after every read has succeeded. A column whose read
                    // throws is never added, and the loop stops there.
                    SSiteColumn.Add(item);
                }
            }
            catch (Exception ex)
            {
                // Logs the inner exception's message when there is one, otherwise the outer
                // message, under the "StorageManager" source. The partial list is then returned.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetSiteColumn", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return SSiteColumn;
        }
        /// <summary>
        /// Quotes a string so it can sit inside an XPath predicate, since XPath 1.0 string literals
        /// have no escape character. For example, abc becomes 'abc' and it's becomes "it's". A
        /// value holding both quote kinds, such as a'b"c, becomes concat('a',"'",'b"c').
        /// </summary>
        private static string XPathLiteral(string value)
        {
            // This is the common case: with no apostrophe present, single quotes cannot end the
            // literal early. An empty value gives ''.
            if (!value.Contains("'")) return "'" + value + "'";
            // An apostrophe is present but no double quote, so double quotes can enclose it
            // unchanged.
            if (!value.Contains("\"")) return "\"" + value + "\"";
            // Both quote kinds are present. Each apostrophe closes the current single-quoted
            // piece, is emitted as its own "'" literal, and a new piece is opened. concat then
            // joins the pieces back into the original text.
            return "concat('" + value.Replace("'", "',\"'\",'") + "')";
        }
        /// <summary>
        /// Builds one SiteFeature per Id child of a Feature element. Each property is read from the
        /// Feature whose Id text matches. There is one outer try, so an exception ends the loop and
        /// the features already built are returned.
        /// </summary>
        private List<SiteFeature> GetFeatures(XPathNavigator navigator)
        { 
            List<SiteFeature> FeaturesList = new List<SiteFeature>();
            try
            {
                XPathNodeIterator colid = navigator.Select("//Feature/Id");
                foreach (XPathNavigator eItem in colid)
                {
                    var item = new SiteFeature();
                    // The Guid is parsed before any lookup. Text that is not a GUID throws
                    // FormatException, which stops the loop at this feature.
                    item.Id = new Guid(eItem.Value);
                    // Concatenating the navigator calls its ToString, which yields the node's
                    // Value. That value is placed inside single quotes directly, without
                    // XPathLiteral. Two Feature elements with the same Id produce two entries
                    // whose lookups use identical queries.
                    item.Name = navigator.GetValue("//Feature[Id='" + eItem + "']/Name");
                    item.ActivateOnDefault = navigator.GetValue("//Feature[Id='" + eItem + "']/ActivateOnDefault");
                    item.AutoActivateInCentralAdmin = navigator.GetValue("//Feature[Id='" + eItem + "']/AutoActivateInCentralAdmin");
                    item.AlwaysForceInstall = navigator.GetValue("//Feature[Id='" + eItem + "']/AlwaysForceInstall");
                    item.ActivationDependencyFeature = navigator.GetValue("//Feature[Id='" + eItem + "']/ActivationDependencyFeature");
                    item.CompatibilityLevel = navigator.GetValue("//Feature[Id='" + eItem + "']/CompatibilityLevel");
                    item.DefaultResourceFile = navigator.GetValue("//Feature[Id='" + eItem + "']/DefaultResourceFile");
                    item.DisplayName = navigator.GetValue("//Feature[Id='" + eItem + "']/DisplayName");
                    item.Description = navigator.GetValue("//Feature[Id='" + eItem + "']/Description");
                    item.FolderName = navigator.GetValue("//Feature[Id='" + eItem + "']/FolderName");
                    item.Scope = navigator.GetValue("//Feature[Id='" + eItem + "']/Scope");
                    item.Status = navigator.GetValue("//Feature[Id='" + eItem + "']/Status");
                    item.Hidden = navigator.GetValue("//Feature[Id='" + eItem + "']/Hidden");
                    item.Version = navigator.GetValue("//Feature[Id='" + eItem + "']/Version");
                    // Added only after the Guid parse and all thirteen reads finish.
                    FeaturesList.Add(item);
                }
            }
            catch(Exception ex)
            {
                // Logged under "GetFeatures". The features built before the failure are still
                // returned.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetFeatures", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return FeaturesList;
        }
        /// <summary>
        /// Follows the same steps as GetFeatures over the same //Feature/Id nodes and reads the
        /// same thirteen properties, but fills WebApplicationFeature objects. A change to one
        /// method's paths does not carry over to the other.
        /// </summary>
        private List<WebApplicationFeature> GetWebFeatures(XPathNavigator navigator)
        {
            List<WebApplicationFeature> FeaturesList = new List<WebApplicationFeature>();
            try
            {
                XPathNodeIterator colid = navigator.Select("//Feature/Id");
                foreach (XPathNavigator eItem in colid)
                {
                    var item = new WebApplicationFeature();
                    // A non-GUID Id throws here and ends the loop, as in GetFeatures.
                    item.Id = new Guid(eItem.Value);
                    item.Name = navigator.GetValue("//Feature[Id='" + eItem + "']/Name");
                    item.ActivateOnDefault = navigator.GetValue("//Feature[Id='" + eItem + "']/ActivateOnDefault");
                    item.AlwaysForceInstall = navigator.GetValue("//Feature[Id='" + eItem + "']/AlwaysForceInstall");
                    item.ActivationDependencyFeature = navigator.GetValue("//Feature[Id='" + eItem + "']/ActivationDependencyFeature");
                    item.AutoActivateInCentralAdmin = navigator.GetValue("//Feature[Id='" + eItem + "']/AutoActivateInCentralAdmin");
                    item.CompatibilityLevel = navigator.GetValue("//Feature[Id='" + eItem + "']/CompatibilityLevel");
                    item.DefaultResourceFile = navigator.GetValue("//Feature[Id='" + eItem + "']/DefaultResourceFile");
                    item.DisplayName = navigator.GetValue("//Feature[Id='" + eItem + "']/DisplayName");
                    item.Description = navigator.GetValue("//Feature[Id='" + eItem + "']/Description");
                    item.FolderName = navigator.GetValue("//Feature[Id='" + eItem + "']/FolderName");
                    item.Scope = navigator.GetValue("//Feature[Id='" + eItem + "']/Scope");
                    item.Status = navigator.GetValue("//Feature[Id='" + eItem + "']/Status");
                    item.Hidden = navigator.GetValue("//Feature[Id='" + eItem + "']/Hidden");
                    item.Version = navigator.GetValue("//Feature[Id='" + eItem + "']/Version");
                    FeaturesList.Add(item);
                }
            }
            catch (Exception ex)
            {
                // Logged under "GetWebFeatures". The partial list is returned.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetWebFeatures", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return FeaturesList;
        }
        /// <summary>
        /// Builds one WebPermissionLevel per Level element, passing each matched node to GetValue.
        /// The per-level try lets one failing level be logged and skipped while the loop continues.
        /// The outer try only covers the selection and iteration.
        /// </summary>
        private List<WebPermissionLevel> GetWebPermissionLevel(XPathNavigator navigator)
        {
            List<WebPermissionLevel> WebPermissionLevelList = new List<WebPermissionLevel>();
            try
            {
                XPathNodeIterator colid = navigator.Select("//Level");
                foreach (XPathNavigator eItem in colid)
                {
                    try
                    {
                        // Levels whose Name reads as the empty string are skipped without logging.
                        // Name is then read a second time for the item.
                        if (GetValue(eItem, "//Level/Name") != "")
                        {
                            var item = new WebPermissionLevel();
                            item.Name = GetValue(eItem, "//Level/Name");
                            item.BasePermissions = GetValue(eItem, "//Level/BasePermissions");
                            item.Description = GetValue(eItem, "//Level/Description");
                            item.Hidden = GetValue(eItem, "//Level/Hidden");
                            item.Id = GetValue(eItem, "//Level/Id");
                            // JID is read from the whole document for every level. Text that is
                            // not a whole number throws in the inner try, so every level is logged
                            // and dropped and the list comes back empty.
                            item.jobId = Convert.ToInt32(navigator.GetValue("//JID"));
                            item.Order = GetValue(eItem, "//Level/Order");
                            item.Type = GetValue(eItem, "//Level/Type");
                            WebPermissionLevelList.Add(item);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Logged under "WebPermissionLevel". The loop moves on to the next Level
                        // node.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "WebPermissionLevel", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached only when selecting or iterating the Level nodes fails. The levels
                // collected so far are returned.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "WebPermissionLevel", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return WebPermissionLevelList;
        }
        /// <summary>
        /// Follows the same steps as GetWebPermissionLevel but without the empty-Name check, so
        /// every Level element whose reads succeed yields a ListPermissionLevel.
        /// </summary>
        private List<ListPermissionLevel> GetListPermissionLevel(XPathNavigator navigator)
        {
            List<ListPermissionLevel> ListPermissionLevelList = new List<ListPermissionLevel>();
            try
            {
                XPathNodeIterator colid = navigator.Select("//Level");
                foreach (XPathNavigator eItem in colid)
                {
                    try
                    {
                        var item = new ListPermissionLevel(); 
                        item.Name = GetValue(eItem, "//Level/Name");
                        item.BasePermissions = GetValue(eItem, "//Level/BasePermissions");
                        item.Description = GetValue(eItem, "//Level/Description");
                        item.Hidden = GetValue(eItem, "//Level/Hidden");
                        item.Id = GetValue(eItem, "//Level/Id");
                        // JID text that is not a whole number makes each level throw, be logged
                        // and be dropped.
                        item.jobId = Convert.ToInt32(navigator.GetValue("//JID"));
                        item.Order = GetValue(eItem, "//Level/Order");
                        item.Type = GetValue(eItem, "//Level/Type");
                        ListPermissionLevelList.Add(item);
                    }
                    catch (Exception ex)
                    {
                        // Logged under "ListPermissionLevel". Iteration continues with the next
                        // Level node.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "ListPermissionLevel", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "ListPermissionLevel", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return ListPermissionLevelList;
        }
        /// <summary>
        /// Builds one SitePermission per RoleDefinition element, each inside its own try so one
        /// failure skips only that entry. Name and Id come from the Group or the User child
        /// depending on AccountType.
        /// </summary>
        private List<SitePermission> GetSitePermissions(XPathNavigator navigator)
        {
            List<SitePermission> Permissions = new List<SitePermission>();
            try
            {
                XPathNodeIterator colid = navigator.Select("//RoleDefinition");
                foreach (XPathNavigator siteItem in colid)
                {
                    try
                    {
                        SitePermission item = new SitePermission();
                        // The RoleDefinition's Name is stored as the permission level. The
                        // holder's name is filled further down.
                        item.PermissionLevel = GetValue(siteItem, "//RoleDefinition/Name");
                        item.JobId = Convert.ToInt32(navigator.GetValue("//JID"));
                        item.Type = GetValue(siteItem, "//RoleDefinition/Type");
                        item.AccountType = GetValue(siteItem, "//RoleDefinition/AccountType");
                        // The comparison is an exact, case-sensitive string match. Any other
                        // AccountType, including an empty one, reads from the User child.
                        if (item.AccountType == "SharePoint Group")
                        { item.Name = GetValue(siteItem, "//RoleDefinition/Group/Name"); }
                        else { item.Name = GetValue(siteItem, "//RoleDefinition/User/Name"); }

                        // Uses the same test as above, so Name and Id always come from the same
                        // child.
                        if (item.AccountType == "SharePoint Group")
                        { item.Id = GetValue(siteItem, "//RoleDefinition/Group/ID"); }
                        else { item.Id = GetValue(siteItem, "//RoleDefinition/User/ID"); }
                        // Group description is read for users as well as groups.
                        item.GroupDescription = GetValue(siteItem, "//RoleDefinition/Group/Description");
                        Permissions.Add(item);
                    }
                    catch (Exception ex)
                    {
                        // Logged under "SitePermissions". The loop continues.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "SitePermissions", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "SitePermissions", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return Permissions;
        }
        /// <summary>
        /// Builds SitePermission objects from SitePermission elements. It works like
        /// GetSitePermissions but also fills UniqueAncestor.
        /// </summary>
        private List<SitePermission> GetWebPermissions(XPathNavigator navigator)
        {
            List<SitePermission> Permissions = new List<SitePermission>();
            try
            {
                XPathNodeIterator colid = navigator.Select("//SitePermission");
                foreach (XPathNavigator siteItem in colid)
                {
                    try
                    {
                        SitePermission item = new SitePermission();
                        item.PermissionLevel = GetValue(siteItem, "//SitePermission/Name");
                        item.JobId = Convert.ToInt32(navigator.GetValue("//JID"));
                        item.AccountType = GetValue(siteItem, "//SitePermission/AccountType");
                        item.Type = GetValue(siteItem, "//SitePermission/Type");
                        // Only this method and GetListPermissions read UniqueAncestor.
                        // GetSitePermissions leaves it unset.
                        item.UniqueAncestor = GetValue(siteItem, "//SitePermission/UniqueAncestor");
                        // Exact match on "SharePoint Group"; anything else reads the User child.
                        if (item.AccountType == "SharePoint Group")
                        { item.Name = GetValue(siteItem, "//SitePermission/Group/Name"); }
                        else { item.Name = GetValue(siteItem, "//SitePermission/User/Name"); }

                        if (item.AccountType == "SharePoint Group")
                        { item.Id = GetValue(siteItem, "//SitePermission/Group/ID"); }
                        else { item.Id = GetValue(siteItem, "//SitePermission/User/ID"); }
                        item.GroupDescription = GetValue(siteItem, "//SitePermission/Group/Description");
                        Permissions.Add(item);
                    }
                    catch (Exception ex)
                    {
                        // Logs under the same "SitePermissions" tag as GetSitePermissions, so log
                        // lines from the two methods share one tag.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "SitePermissions", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "SitePermissions", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return Permissions;
        }
        /// <summary>
        /// Builds one ListContentMetaData per ListItemMetaData element, copying eight text values.
        /// Each entry has its own try, so one failing entry is logged and skipped.
        /// </summary>
        private List<ListContentMetaData> GetListItemMetaData(XPathNavigator navigator)
        {
            List<ListContentMetaData> ListItemMetaDataList = new List<ListContentMetaData>();
            try
            {
                XPathNodeIterator colid = navigator.Select("//ListItemMetaData");
                foreach (XPathNavigator siteItem in colid)
                {
                    try
                    {
                        ListContentMetaData item = new ListContentMetaData();
                        item.webUrl = GetValue(siteItem, "//ListItemMetaData/WebUrl");
                        // webName is filled from the WebTitle element, not from an element named
                        // WebName.
                        item.webName = GetValue(siteItem, "//ListItemMetaData/WebTitle");
                        item.ListUrl = GetValue(siteItem, "//ListItemMetaData/ListUrl");
                        item.ListName = GetValue(siteItem, "//ListItemMetaData/ListName");
                        item.ItemUrl = GetValue(siteItem, "//ListItemMetaData/ItemUrl");
                        item.ItemName = GetValue(siteItem, "//ListItemMetaData/ItemName");
                        item.MetaData = GetValue(siteItem, "//ListItemMetaData/MetaData");
                        item.ContentType = GetValue(siteItem, "//ListItemMetaData/ContentType");
                        ListItemMetaDataList.Add(item);
                    }
                    catch (Exception ex)
                    {
                        // Logged under "ListItemMetaData". Iteration continues.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "ListItemMetaData", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "ListItemMetaData", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return ListItemMetaDataList;
        }
        /// <summary>
        /// Builds one ListPermission per ListPermission element, each in its own try. It follows
        /// the same pattern as GetWebPermissions, with an extra rule for choosing Id.
        /// </summary>
        private List<ListPermission> GetListPermissions(XPathNavigator navigator, List list)
        {
            List<ListPermission> ListPermissionsList = new List<ListPermission>();
            try
            {
                XPathNodeIterator colid = navigator.Select("//ListPermission");
                foreach (XPathNavigator siteItem in colid)
                {
                    try
                    {
                        ListPermission item = new ListPermission();
                        item.PermissionLevel = GetValue(siteItem, "//ListPermission/Name");
                        item.JobId = Convert.ToInt32(navigator.GetValue("//JID"));
                        item.AccountType = GetValue(siteItem, "//ListPermission/AccountType");
                        item.Type = GetValue(siteItem, "//ListPermission/Type");
                        item.UniqueAncestor = GetValue(siteItem, "//ListPermission/UniqueAncestor");
                        // Name depends only on AccountType: Group/Name for an exact "SharePoint
                        // Group", otherwise User/Name.
                        if (item.AccountType == "SharePoint Group")
                        { item.Name = GetValue(siteItem, "//ListPermission/Group/Name"); }
                        else { item.Name = GetValue(siteItem, "//ListPermission/User/Name"); }

                        // Type is checked before AccountType. For example, Type "Inherited" with
                        // AccountType "SharePoint Group" takes Id from ListPermission/ID, while
                        // Name above still comes from Group/Name.
                        if (item.Type == "Inherited")
                        { item.Id = GetValue(siteItem, "//ListPermission/ID"); }
                        else if (item.AccountType == "SharePoint Group")
                        { item.Id = GetValue(siteItem, "//ListPermission/Group/ID"); }
                        else { item.Id = GetValue(siteItem, "//ListPermission/User/ID"); }
                        item.GroupDescription = GetValue(siteItem, "//ListPermission/Group/Description");
                        ListPermissionsList.Add(item);
                    }
                    catch (Exception ex)
                    {
                        // Logged under "ListPermissions". The loop continues with the next
                        // element.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "ListPermissions", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "ListPermissions", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return ListPermissionsList;
        }
        /// <summary>
        /// Builds one User per ID child of Users/User. Each property is read from the User whose ID
        /// text matches. There is one outer try, so an exception ends the loop and the users built
        /// so far are returned.
        /// </summary>
        private List<User> GetUsers(XPathNavigator navigator)
        {
            List<User> Users = new List<User>();
            try
            {
                XPathNodeIterator colid = navigator.Select("//Users/User/ID");
                foreach (XPathNavigator eItem in colid)
                {
                    var item = new User();
                    // The navigator's ToString yields its Value. That value is put between single
                    // quotes in the predicate, without XPathLiteral.
                    item.Name = navigator.GetValue("//Users/User[ID='" + eItem + "']/Name");
                    // ID is taken straight from the selected node rather than through a lookup.
                    item.ID = eItem.Value;
                    item.BrowseUserInformation = navigator.GetValue("//Users/User[ID='" + eItem + "']/BrowseUserInformation");
                    item.ParticipatedGroups = navigator.GetValue("//Users/User[ID='" + eItem + "']/ParticipatedGroups");
                    item.AccountType = navigator.GetValue("//Users/User[ID='" + eItem + "']/AccountType");
                    item.IsSiteAdmin = navigator.GetValue("//Users/User[ID='" + eItem + "']/IsSiteAdmin");
                    item.LoginName = navigator.GetValue("//Users/User[ID='" + eItem + "']/LoginName");
                    item.Email = navigator.GetValue("//Users/User[ID='" + eItem + "']/Email");
                    Users.Add(item);
                }
            }
            catch (Exception ex)
            {
                // Failures are logged under the method name "GetServers", so the log has to be
                // searched for that tag.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetServers", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return Users;
        }        
    }
}
