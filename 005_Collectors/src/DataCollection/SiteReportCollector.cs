/*
 * Gathers configuration and security details of one SharePoint web and writes them as nested
 * elements through the inherited MessageWriter. OnCollect first resolves the requesting user. It
 * then reopens the site collection under that user's token, opens the requested web and writes a
 * header. After that come the general properties from GetWeb, then one section for each category
 * named in CollectorWorkItem.Categories, where "Full" selects every section. The fields
 * __SiteCollection and __Web carry the open site and web to the section helpers, so those helpers
 * depend on OnCollect having set them. Most section helpers open their own element, log their own
 * failures and close the element in a finally block, which keeps start and end calls paired. For
 * Active Directory groups, GetAccountType and GetADGroupMembers query a global catalog to expand
 * the group into member names.
 */
#region References
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Globalization;
using System.IO;
using System.IO.IsolatedStorage;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Administration.AccessControl;
using System.Data.SqlClient;
using Microsoft.SharePoint.WebPartPages;
using System.Security.Cryptography;
using Microsoft.SharePoint.Workflow;
using System.DirectoryServices;
using System.Security.Principal;
using AgentCore;
#endregion References

namespace DataCollection
{
    internal class SiteReportCollector : DataCollectorBase
    {
        /// <summary>
        /// The request being served: site collection and web IDs, user ID, report name, job ID,
        /// category list and directory options. Every nested collector created by GetWebs shares
        /// this same object, and GetWebs rewrites its WebId before each one runs.
        /// </summary>
        private ReportRequestManager CollectorWorkItem;
        /// <summary>
        /// Site collection opened under the requesting user's token in OnCollect. The helpers read
        /// its Url, ID and RootWeb. It is disposed in OnCollect's finally block.
        /// </summary>
        private SPSite __SiteCollection;
        /// <summary>
        /// The web being reported. It is set in OnCollect and again by GetWeb. RegionalSettings,
        /// the permission helpers and GetWebParts all read it, so they cannot run before it is
        /// assigned.
        /// </summary>
        private SPWeb __Web;
        /// <summary>
        /// The requesting user, looked up in the root web's AllUsers by CollectorWorkItem.UserId.
        /// Its UserToken opens the second SPSite, so later reads run with that user's rights.
        /// </summary>
        private SPUser SubSiteFarmUser;
        private SPContentType __SPContentType;
        private string CommonAppDataPath;
        /// <summary>
        /// Returns a fixed empty string, so GetWeb always writes an empty AppDatabaseName element.
        /// AppDatabaseTargetApplicationId below works the same way.
        /// </summary>
        public string AppDatabaseName
        {
            get
            {
                return "";
            }
        }
        public string AppDatabaseTargetApplicationId
        {
            get
            {
                return "";
            }
        }
        /// <summary>
        /// Returns default(Guid) through new Guid(), and GetWeb writes its string form.
        /// AppInstanceId below does the same.
        /// </summary>
        public Guid AppDatabaseServerReferenceId
        {
            get
            {
                return new Guid();
            }
        }
        public Guid AppInstanceId
        {
            get
            {
                return new Guid();
            }
        }
        /// <summary>
        /// Fixed empty string. GetWeb calls the LINQ Count() on it, which counts characters, so
        /// ClientFormWebDataCount is always written as 0.
        /// </summary>
        public string ClientFormWebData
        {
            get
            {
                return "";
            }
        }
        /// <summary>
        /// Fixed false value that GetWeb writes as-is. EnableMinimalDownload, HideSiteContentsLink,
        /// IsAppWeb, RequireDynamicCanary and SaveSiteAsTemplateEnabled below behave the same way.
        /// </summary>
        public bool DocumentLibraryCalloutOfficeWebAppPreviewersDisabled
        {
            get
            {
                return false;
            }
        }
        public bool EnableMinimalDownload
        {
            get
            {
                return false;
            }
        }
        /// <summary>
        /// Empty string that GetWeb counts with the LINQ Count(), so the FeatureDefinitions element
        /// is written as 0.
        /// </summary>
        public string FeatureDefinitions
        {
            get
            {
                return "";
            }
        }
        public bool HideSiteContentsLink
        {
            get
            {
                return false;
            }
        }
        /// <summary>
        /// Builds an array holding one empty string. string.Join(",", ...) in GetWeb therefore
        /// writes an empty IndexedPropertyKeys element, with no separator because there is only one
        /// item.
        /// </summary>
        public string[] IndexedPropertyKeys
        {
            get
            {
                List<string> lststr = new List<string>();
                lststr.Add("");
                return lststr.ToArray();
            }
        }
        public bool IsAppWeb
        {
            get
            {
                return false;
            }
        }
        public string NonHostHeaderUrl
        {
            get
            {
                return "";
            }
        }
        /// <summary>
        /// Installed languages from the current __Web's regional settings. Reading it before __Web
        /// is set throws a NullReferenceException; GetWeb iterates it only after assigning __Web.
        /// </summary>
        public SPLanguageCollection RegionalSettings
        {
            get { return __Web.RegionalSettings.InstalledLanguages; }
        }
        public bool RequireDynamicCanary
        {
            get
            {
                return false;
            }
        }
        public bool SaveSiteAsTemplateEnabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// More fixed empty strings. GetWeb writes SiteClientTag, GetContentTypes writes JSLink,
        /// and GetWebTemplates writes CompatibilityLevelWebTemplate, IsFarmWideTemplate and
        /// UserLicensingId for every template.
        /// </summary>
        public string SiteClientTag
        {
            get
            {
                return "";
            }
        }
        public string JSLink
        {
            get
            {
                return "";
            }
        }
        public string CompatibilityLevelWebTemplate
        {
            get
            {
                return "";
            }
        }
        public string IsFarmWideTemplate
        {
            get
            {
                return "";
            }
        }
        public string UserLicensingId
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// Hands the name "WebDataCollector" to the base class and stores the work item, from which
        /// OnCollect reads the site, web, user and categories to report.
        /// </summary>
        internal SiteReportCollector(ReportRequestManager ctWorkItem)
            : base("WebDataCollector", ctWorkItem)
        {
            // Joins the Personal special folder with "GenC2" and "ServerSettings" using
            // backslashes, giving a path of the form <Personal>\GenC2\ServerSettings.
            CommonAppDataPath = string.Format(@"{0}\{1}\{2}", Environment.GetFolderPath(Environment.SpecialFolder.Personal), "GenC2", "ServerSettings");
            CollectorWorkItem = ctWorkItem;
        }

        /// <summary>
        /// To collect the web informations
        /// </summary>
        /// <returns></returns>
        protected override bool OnCollect()
        {
            // Each section reassigns this flag, and every section helper called below returns true
            // once it has run. The method therefore returns false only when a step before GetWeb
            // throws: opening the site, resolving the user, opening the web or writing the header.
            bool isCollected = false;
            try //To collect the web basic information
            {
                // This first SPSite uses the process identity only to look up the requesting user.
                // It and its root web are disposed when the using blocks end.
                using (SPSite siteCollection = new SPSite(CollectorWorkItem.SiteCollectionId))
                {
                    this.__SiteCollection = siteCollection;
                    using (SPWeb siteCollectionWeb = siteCollection.OpenWeb())
                    {
                        // UserId goes through Convert.ToInt32, so a non-numeric string throws
                        // FormatException. Like a failed user lookup, that lands in the catch
                        // below with nothing collected.
                        SubSiteFarmUser = siteCollectionWeb.AllUsers.GetByID(Convert.ToInt32(CollectorWorkItem.UserId));
                    }
                }
                // Reopens the site collection with the user's token. Everything read afterwards,
                // including CurrentUser, UserIsSiteAdmin and the permission-dependent properties,
                // then reflects that user's rights rather than the process account's.
                __SiteCollection = new SPSite(CollectorWorkItem.SiteCollectionId, SubSiteFarmUser.UserToken);



                // The web is also kept in __Web, so helpers such as OnCollectSitePermission and
                // GetWebParts can reach it without a parameter.
                using (SPWeb web = __SiteCollection.OpenWeb(CollectorWorkItem.WebId))
                {
                    __Web = web;
                    // Header: the report name and scope, then a Web element that wraps the JID,
                    // site collection URL and ID, the site URL, GetWeb's properties and every
                    // category section below.
                    MessageWriter.WriteStartElement("Data");
                    MessageWriter.WriteElement<string>("ReportName", CollectorWorkItem.ReportName);

                    MessageWriter.WriteElement<string>("Scope", "Web");
                    MessageWriter.WriteStartElement("Web");
                    MessageWriter.WriteElement<string>("JID", CollectorWorkItem.JID);
                    MessageWriter.WriteElement<string>("SiteCollectionUrl", __SiteCollection.Url);
                    MessageWriter.WriteElement<Guid>("SiteCollectionID", __SiteCollection.ID);
                    MessageWriter.WriteElement<string>("SiteUrl", web.Url);


                    // GetWeb writes its properties directly into the open Web element, without a
                    // wrapper of its own.
                    isCollected = GetWeb(web);
                    // Each block below runs when Categories contains "Full" or one of the names
                    // listed for that block. The blocks always run in this fixed order, whatever
                    // order the names have in Categories.
                    if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("Features"))
                    {
                        SPFeatureCollection F1 = web.Features;
                        isCollected = GetFeatures(F1);
                    }
                    // One FieldCollector serves all fields. GetFields logs and swallows each
                    // field's failure, so the loop continues. The Fields element is opened and
                    // closed here rather than in a helper.
                    if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("Site Fields") || CollectorWorkItem.Categories.Contains("SiteColumnsInEachSiteCollection"))
                    {
                        MessageWriter.WriteStartElement("Fields");
                        FieldCollector f = new FieldCollector();
                        SPFieldCollection siteColumns = web.Fields;
                        foreach (SPField su in siteColumns)
                        {
                            GetFields(f, su);
                        }
                        MessageWriter.WriteEndElement();
                        isCollected = true;
                    }
                    if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("List Templates") || CollectorWorkItem.Categories.Contains("ListTemplatesInAllSite"))
                    {
                        // The web's list template gallery and the site collection's custom
                        // templates for this web both go to GetListTemplates, which writes them
                        // into one element.
                        SPListTemplateCollection listTemplateGallery = __Web.ListTemplates;
                        SPListTemplateCollection customListTemplates = __Web.Site.GetCustomListTemplates(__Web);
                        isCollected = GetListTemplates(listTemplateGallery, customListTemplates);
                    }
                    if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("Site Templates") || CollectorWorkItem.Categories.Contains("SiteTemplatesInAllSite"))
                    {
                        // Templates are filtered by the farm's global server language. If that
                        // lookup fails, GetLocaleIdUnsigned yields 0, and 0 is passed on.
                        uint language = GetLocaleIdUnsigned();
                        SPWebTemplateCollection webTempCol = __Web.GetAvailableWebTemplates(language);
                        isCollected = GetWebTemplates(webTempCol);
                    }
                    if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("Groups"))
                    {
                        // Groups are written one at a time through GroupCollector. GetGroup has no
                        // handler, so a failure inside it escapes to OnCollect's catch and skips
                        // every later section.
                        MessageWriter.WriteStartElement("Groups");
                        GroupCollector g = new GroupCollector();
                        SPGroupCollection gp = web.Groups;
                        foreach (SPGroup sg in gp)
                        {
                            GetGroup(g, sg);
                        }
                        MessageWriter.WriteEndElement();
                        isCollected = true;
                    }
                    if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("Users"))
                    {
                        SPUserCollection users = web.Users;
                        isCollected = GetUsers(users);
                    }
                    // Column references are included only when "Full", "SiteContentTypes" or
                    // "ContentsTypesAvailable" is present. For example, Categories holding only
                    // "Site Content Types" passes the outer test but not the inner one, so
                    // GetContentTypes runs with isContentTypeReport false and omits
                    // ColumnReferences.
                    if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("Site Content Types") || CollectorWorkItem.Categories.Contains("ContentsTypesAvailable"))
                    {
                        SPContentTypeCollection cont = web.ContentTypes;
                        if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("SiteContentTypes") || CollectorWorkItem.Categories.Contains("ContentsTypesAvailable"))
                        {
                            isCollected = GetContentTypes(cont, true);
                        }
                        else
                        {
                            isCollected = GetContentTypes(cont, false);
                        }
                    }
                    // This section leaves isCollected as it was, and the success flag returned by
                    // OnCollectSitePermission is discarded.
                    if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("PermissionConfigured") || CollectorWorkItem.Categories.Contains("Site Permissions"))
                    {

                        SPGroupCollection groups = web.Groups;
                        SPUserCollection users = web.Users;
                        OnCollectSitePermission(groups, users);
                    }
                    if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("Workflows") || CollectorWorkItem.Categories.Contains("WorkflowsConfigured"))
                    {
                        SPWorkflowCollection webworkflows = web.Workflows;
                        isCollected = GetSiteWorkflows(webworkflows);
                    }
                    if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("Permission Levels"))
                    {
                        SPRoleDefinitionCollection perms = web.RoleDefinitions;
                        isCollected = GetPermissionLevels(perms);
                    }
                    if (CollectorWorkItem.Categories.Contains("Full") || CollectorWorkItem.Categories.Contains("Site Web Parts") || CollectorWorkItem.Categories.Contains("WebPartsInAllSite"))
                    {
                        // The null check skips the section when no web part gallery is returned.
                        // Only files whose names end in ".dwp" or ".webpart" are reported, and
                        // this EndsWith is case-sensitive, so a file ending in ".WebPart" is
                        // skipped.
                        SPList WebPartGallery = web.GetCatalog(SPListTemplateType.WebPartCatalog);
                        if (WebPartGallery != null)
                        {
                            SPListItemCollection coll = WebPartGallery.Items;
                            MessageWriter.WriteStartElement("WebParts");
                            foreach (SPListItem item in coll)
                            {
                                if (item.File.Name.EndsWith(".dwp") || item.File.Name.EndsWith(".webpart")) GetWebParts(item);
                            }
                            MessageWriter.WriteEndElement();
                        }
                    }


                    // Closes the Web element opened in the header.
                    MessageWriter.WriteEndElement();

                }

            }
            catch (System.Exception ex)
            {
                // The failure is logged, and output stops inside whichever section was being
                // written. isCollected keeps the value it had at that point.
                LogStatus(new string[] { "Web", ex.Message });
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "OnCollect", ex.Message);
            }
            finally
            {
                // Disposes the user-token site and the web, flushes and closes the writer, then
                // rewinds MessageStream to position 0 so the next read starts at the first byte.
                // These steps run on both success and failure.
                if (__SiteCollection != null) __SiteCollection.Dispose();
                if (__Web != null) __Web.Dispose();
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0;
            }

            return isCollected;
        }


        /// <summary>
        /// Walks the given subwebs depth first. Each one is collected by a fresh
        /// SiteReportCollector that shares CollectorWorkItem after its WebId is pointed at that
        /// subweb. For example, with webs A (which has child A1) and B, the order is A, A1, B, and
        /// WebId is left at B's ID. The result is that of the last child collector or recursive
        /// call. A failure at this level is logged and skips the remaining siblings; nested calls
        /// catch their own failures.
        /// </summary>
        private bool GetWebs(SPWebCollection webs)
        {
            bool isCollected = false;
            try
            {
                int skipsubsites = 0;
                foreach (SPWeb subweb in webs)
                {
                    // The shared work item is changed before each child collector is built.
                    // Because every collector reads the same object, WebId must name the subweb
                    // before that collector runs.
                    CollectorWorkItem.WebId = subweb.ID;
                    SiteReportCollector wc = new SiteReportCollector(CollectorWorkItem);
                    isCollected = wc.CollectData();
                    skipsubsites = skipsubsites + 1;

                    // Recurses only into subwebs that have children of their own, and the
                    // recursive call's result replaces isCollected.
                    if (subweb.Webs.Count > 0)
                    {
                        isCollected = GetWebs(subweb.Webs);
                    }
                }
            }
            catch (System.Exception exp)
            {
                LogStatus(new string[] { "SubSites", exp.Message });
                ErrorLogHost.ErrorLogger.GetLogger().LogException("SiteCollectionBaseDataCollector", "GetWeb", exp.Message);
            }
            return isCollected;
        }

        /// <summary>
        /// Writes a SitePermissions element for __Web, so it depends on OnCollect having set __Web
        /// and __SiteCollection. There are three cases. A web with unique role assignments lists
        /// its own groups and users that match its role assignments. An inheriting web in a
        /// Get-SnapshotWeb or Get-SiteCollection report, unless NonroleBasedpermissionsOnly is set,
        /// lists the root web's groups and users matched against this web's role assignments. Any
        /// other inheriting web gets a single Inherited entry. Returns true unless an exception is
        /// logged.
        /// </summary>
        public bool OnCollectSitePermission(SPGroupCollection groups, SPUserCollection users)
        {
            bool result = false;
            try
            {
                MessageWriter.WriteStartElement("SitePermissions");
                if (__Web.HasUniqueRoleAssignments)
                {
                    GetUniquePermissionInformation(groups, users);
                }
                else
                {
                    // Example: with ReportName "Get-SnapshotWeb" and NonroleBasedpermissionsOnly
                    // false, an inheriting web reports the root web's principals. With the flag
                    // true, the same web falls through to the single Inherited entry.
                    if (!CollectorWorkItem.NonroleBasedpermissionsOnly && (CollectorWorkItem.ReportName == "Get-SnapshotWeb" || CollectorWorkItem.ReportName == "Get-SiteCollection"))
                    {
                        SPWeb RootWeb = __SiteCollection.RootWeb;
                        SPGroupCollection RootWebGroups = RootWeb.Groups;
                        SPUserCollection RootWebUsers = RootWeb.Users;
                        GetUniquePermissionInformation(RootWebGroups, RootWebUsers);
                    }
                    else
                    {
                        MessageWriter.WriteStartElement("SitePermission");
                        MessageWriter.WriteElement<string>("WebURL", __Web.Url);
                        MessageWriter.WriteElement<string>("WebTitle", __Web.Title);
                        MessageWriter.WriteElement<string>("Type", "Inherited");
                        // The first unique ancestor's URL tells the reader which web defines the
                        // permissions this web inherits.
                        MessageWriter.WriteElement<string>("UniqueAncestor", __Web.FirstUniqueAncestorWeb.Url);
                        MessageWriter.WriteEndElement();
                    }
                }
                result = true;
            }
            catch (System.Exception exp)
            {
                LogStatus(new string[] { "SitePermission", exp.Message });
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebdataCollector", "OnCollect Site Permission", exp.Message);
            }
            finally
            {
                // Closes SitePermissions whether or not the body threw, so later sections are
                // written at the right nesting level.
                MessageWriter.WriteEndElement();
            }
            return result;
        }
        /// <summary>
        /// For every group and then every user in the given collections, writes one SitePermission
        /// element for each role assignment of __Web whose member matches. Groups match by Name and
        /// users by ID, and a match's role definition names are concatenated into the Name field.
        /// For example, a group bound to Read and Contribute gets "ReadContribute", while a user
        /// with the same bindings gets "Read,Contribute,", because only the user loop adds commas.
        /// Nothing is caught here, so a failure goes to OnCollectSitePermission, which logs it.
        /// </summary>
        private void GetUniquePermissionInformation(SPGroupCollection groups, SPUserCollection users)
        {
            SPRoleDefinitionBindingCollection roleBindCollection = new SPRoleDefinitionBindingCollection();
            SPRoleDefinition roleDefinition = new SPRoleDefinition();
            SPGroup currentGroup;
            // Stays "SharePoint Group" for the whole group loop. The user loop then overwrites it
            // for each user with GetAccountType's result.
            string typeofUser = "SharePoint Group";
            foreach (SPGroup group in groups)
            {
                currentGroup = group;
                foreach (SPRoleAssignment role in __Web.RoleAssignments)
                {
                    // Every role assignment is scanned again for every group, so the work grows
                    // with the number of groups times the number of assignments.
                    if (group.Name == role.Member.Name)
                    {
                        SPRoleDefinitionBindingCollection col = role.RoleDefinitionBindings;
                        string rolename = string.Empty;
                        foreach (SPRoleDefinition def in col)
                        {
                            rolename = rolename + def.Name;
                        }
                        MessageWriter.WriteStartElement("SitePermission");
                        MessageWriter.WriteElement<string>("WebURL", __Web.Url);
                        MessageWriter.WriteElement<string>("WebTitle", __Web.Title);
                        MessageWriter.WriteElement<string>("Type", "Unique");
                        // UniqueAncestor is left empty for unique entries. Only the Inherited
                        // entry written by OnCollectSitePermission carries an ancestor URL.
                        MessageWriter.WriteElement<string>("UniqueAncestor", "");
                        MessageWriter.WriteElement<string>("Name", rolename);
                        MessageWriter.WriteElement<string>("AccountType", typeofUser);
                        MessageWriter.WriteStartElement("Group");
                        MessageWriter.WriteElement<string>("Name", currentGroup.Name);
                        MessageWriter.WriteElement<int>("ID", currentGroup.ID);
                        MessageWriter.WriteElement<string>("Description", currentGroup.Description);
                        MessageWriter.WriteElement<SPMember>("Owner", currentGroup.Owner);
                        MessageWriter.WriteEndElement();
                        MessageWriter.WriteEndElement();
                    }
                }

            }
            // Cleared before each user because GetAccountType appends to it. For a domain group,
            // that call also queries Active Directory.
            List<string> NTGroupMembersOfADGroup = new List<string>();
            foreach (SPUser user in users)
            {
                NTGroupMembersOfADGroup.Clear();
                // Yields "AD group" or "User", or an empty string if reading IsDomainGroup itself
                // throws.
                typeofUser = GetAccountType(user, NTGroupMembersOfADGroup);
                foreach (SPRoleAssignment roleAssignment in __Web.RoleAssignments)
                {
                    if (user.ID == roleAssignment.Member.ID)
                    {
                        SPRoleDefinitionBindingCollection col = roleAssignment.RoleDefinitionBindings;
                        string rolename = string.Empty;
                        foreach (SPRoleDefinition def in col)
                        {
                            rolename = rolename + def.Name + ",";
                        }

                        MessageWriter.WriteStartElement("SitePermission");
                        MessageWriter.WriteElement<string>("WebURL", __Web.Url);
                        MessageWriter.WriteElement<string>("WebTitle", __Web.Title);
                        MessageWriter.WriteElement<string>("Type", "Unique");
                        MessageWriter.WriteElement<string>("UniqueAncestor", "");
                        MessageWriter.WriteElement<string>("Name", rolename);
                        MessageWriter.WriteElement<string>("AccountType", typeofUser);
                        MessageWriter.WriteStartElement("User");
                        MessageWriter.WriteElement<string>("Name", user.Name);
                        MessageWriter.WriteElement<int>("ID", user.ID);
                        MessageWriter.WriteEndElement();
                        MessageWriter.WriteEndElement();
                    }
                }
            }

        }
        /// <summary>
        /// Writes a RoleDefinitions element with one RoleDefinition entry per matching role
        /// binding, and groups and users both match role assignments by ID. A group with users
        /// produces one entry per member per binding, while an empty group produces one memberless
        /// entry per binding. A domain group whose Active Directory members were found produces one
        /// entry per member per binding; any other user produces one entry per binding. For
        /// example, a group of three users assigned two bindings yields six entries. Returns the
        /// last inner result, which stays false when nothing matched.
        /// </summary>
        private bool GetPermissionInformation(SPGroupCollection groups, SPUserCollection users)
        {
            bool retVal = false;
            SPRoleDefinitionBindingCollection roleBindCollection = new SPRoleDefinitionBindingCollection();
            SPRoleDefinition roleDefinition = new SPRoleDefinition();
            string typeofUser = "SharePoint group";
            try
            {
                MessageWriter.WriteStartElement("RoleDefinitions");
                foreach (SPGroup group in groups)
                {
                    SPUserCollection users1 = group.Users;
                    // A null or empty user collection takes the else branch, which still reports
                    // the group's bindings with an empty Member.
                    if (users1 != null && users1.Count > 0)
                    { //Empty SharePoint groups.
                        foreach (SPUser childUser in users1)
                        {
                            // The full role assignment list is rescanned for each member of the
                            // group.
                            foreach (SPRoleAssignment role in __Web.RoleAssignments)
                            {
                                if (group.ID == role.Member.ID)
                                {
                                    foreach (SPRoleDefinition roleDef in role.RoleDefinitionBindings)
                                    {
                                        retVal = GetPermissionInformation(roleDef, childUser, group, false, "", "SharePoint Group");
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        foreach (SPRoleAssignment role in __Web.RoleAssignments)
                        {
                            if (group.ID == role.Member.ID)
                            {
                                foreach (SPRoleDefinition roleDef in role.RoleDefinitionBindings)
                                {
                                    retVal = GetPermissionInformation(roleDef, null, group, false, "", "SharePoint Group");
                                }
                            }
                        }
                    }
                }
                List<string> NTGroupMembersOfADGroup = new List<string>();
                foreach (SPUser user in users)
                {
                    NTGroupMembersOfADGroup.Clear();

                    typeofUser = GetAccountType(user, NTGroupMembersOfADGroup);

                    // An empty list means the user is not a domain group, no directory server is
                    // configured, or the directory lookup returned no members. In all of these
                    // cases each binding is reported once for the user.
                    if (NTGroupMembersOfADGroup.Count == 0)
                    {
                        foreach (SPRoleAssignment role in __Web.RoleAssignments)
                        {
                            if (user.ID == role.Member.ID)
                            {
                                foreach (SPRoleDefinition roleDef in role.RoleDefinitionBindings)
                                {
                                    retVal = GetPermissionInformation(roleDef, user, null, true, "", typeofUser);
                                }
                            }
                        }
                    }
                    else
                    {
                        // Each Active Directory member name is passed as the Member text, while
                        // the User block still describes the SharePoint domain-group principal.
                        foreach (string NTMember in NTGroupMembersOfADGroup)
                        {
                            foreach (SPRoleAssignment role in __Web.RoleAssignments)
                            {
                                if (user.ID == role.Member.ID)
                                {
                                    foreach (SPRoleDefinition roleDef in role.RoleDefinitionBindings)
                                    {
                                        retVal = GetPermissionInformation(roleDef, user, null, true, NTMember.ToString(), typeofUser);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (System.Exception exp)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebdataCollector", "OnCollect Site Permission", exp.Message);
            }
            finally
            {
                // Closes RoleDefinitions whether or not an exception was logged, which keeps the
                // nesting balanced.
                MessageWriter.WriteEndElement();
            }

            return retVal;
        }
        /// <summary>
        /// Writes a Users element with one User element per user. Each user has its own
        /// try/finally, so a property that throws ends that user's element early but still closes
        /// it, and the loop moves on. Returns true in every case.
        /// </summary>
        private bool GetUsers(SPUserCollection users)
        {
            try
            {
                SPUser Inforusers;
                MessageWriter.WriteStartElement("Users");
                foreach (SPUser user in users)
                {
                    try
                    {
                        Inforusers = user;
                        MessageWriter.WriteStartElement("User");
                        MessageWriter.WriteElement<int>("ID", Inforusers.ID);
                        MessageWriter.WriteElement<string>("Name", Inforusers.Name);
                        MessageWriter.WriteElement<bool>("BrowseUserInformation", Inforusers.AllowBrowseUserInfo);
                        // Group names are joined with commas and no trailing separator, for
                        // example "Members,Visitors". A user in no groups gets "".
                        List<string> parsticipatedGroups = new List<string>();
                        SPGroupCollection SPgroups = user.Groups;
                        foreach (SPGroup group in SPgroups)
                        {
                            parsticipatedGroups.Add(group.Name);
                        }
                        MessageWriter.WriteElement<string>("ParticipatedGroups", string.Join(",", parsticipatedGroups.ToArray()));
                        parsticipatedGroups = null;
                        // IsDomainGroup chooses between "DomainGroup" and "User". These labels
                        // differ from the "AD group" text that GetAccountType produces for the
                        // permission sections.
                        MessageWriter.WriteElement<string>("AccountType", user.IsDomainGroup == true ? "DomainGroup" : "User");
                        MessageWriter.WriteElement<bool>("IsSiteAdmin", Inforusers.IsSiteAdmin);
                        MessageWriter.WriteElement<string>("LoginName", Inforusers.LoginName);
                        MessageWriter.WriteElement<string>("Email", Inforusers.Email);

                    }
                    catch (System.Exception exp)
                    {
                        LogStatus(new string[] { "Users", exp.Message });
                        ErrorLogHost.ErrorLogger.GetLogger().LogException("SiteCollectionDataCollector", "Collecting CustomWebTemplates", exp.Message);
                    }
                    finally
                    {
                        MessageWriter.WriteEndElement();
                    }
                }
            }

            catch (System.Exception e)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("SiteCollectionDataCollector", "Enumerating CustomWebTemplates", e.Message);
            }
            finally
            {
                MessageWriter.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// The collection passed in holds the web's workflow instances. Each instance becomes a
        /// Workflow element holding its association's name and description, author, created and
        /// modified times, history and task lists, lock state and internal state. Per-instance
        /// try/finally keeps the elements balanced when one instance fails. Returns true in every
        /// case.
        /// </summary>
        private bool GetSiteWorkflows(SPWorkflowCollection webTemplates)
        {

            try
            {
                MessageWriter.WriteStartElement("Workflows");
                foreach (SPWorkflow swc in webTemplates)
                {
                    try
                    {
                        MessageWriter.WriteStartElement("Workflow");
                        SPWorkflowTaskCollection taskCol = swc.Tasks;
                        MessageWriter.WriteElement<string>("WorkflowName", swc.ParentAssociation.Name);
                        MessageWriter.WriteElement<string>("Description", swc.ParentAssociation.Description);
                        MessageWriter.WriteElement<SPUser>("Initiator", swc.AuthorUser);
                        MessageWriter.WriteElement<DateTime>("StartedOn", swc.Created);
                        MessageWriter.WriteElement<DateTime>("LastRun", swc.Modified);
                        MessageWriter.WriteElement<SPList>("HistoryList", swc.HistoryList);
                        MessageWriter.WriteElement<string>("LockedState", swc.IsLocked == true ? "Locked" : "UnLocked");
                        MessageWriter.WriteElement<SPList>("TaskList", swc.TaskList);
                        MessageWriter.WriteElement<string>("WorkflowStatus", swc.InternalState.ToString());
                        // A WorkFlowTasks block appears only when the instance has tasks; an
                        // instance without tasks gets no empty block.
                        if (taskCol.Count > 0)
                        {
                            MessageWriter.WriteStartElement("WorkFlowTasks");
                            foreach (SPWorkflowTask tasks in taskCol)
                            {
                                MessageWriter.WriteStartElement("WorkFlowTask");
                                // Task values are read by field position in the task item, not by
                                // field name, so they follow the field order of the task list.
                                // Convert.ToString turns a null value into an empty string.
                                MessageWriter.WriteElement<string>("TaskTitle", Convert.ToString(tasks[1]));
                                MessageWriter.WriteElement<string>("TaskAssignedTo", Convert.ToString(tasks[7]));
                                MessageWriter.WriteElement<string>("DueDate", Convert.ToString(tasks[11]));
                                MessageWriter.WriteElement<string>("TaskStatus", Convert.ToString(tasks[5]));
                                MessageWriter.WriteElement<string>("Outcome", Convert.ToString(tasks[15]));
                                MessageWriter.WriteEndElement();
                            }
                            MessageWriter.WriteEndElement();
                        }

                    }
                    catch (System.Exception exp)
                    {
                        ErrorLogHost.ErrorLogger.GetLogger().LogException("SiteCollectionDataCollector", "Collecting CustomWebTemplates", exp.Message);
                    }
                    finally
                    {
                        // The Workflow element is closed even when a property read throws partway,
                        // so the next instance starts at the right level.
                        MessageWriter.WriteEndElement();
                    }
                }

            }

            catch (System.Exception e)
            {
                LogStatus(new string[] { "SiteWorkflows", e.Message });
                ErrorLogHost.ErrorLogger.GetLogger().LogException("SiteCollectionDataCollector", "Enumerating CustomWebTemplates", e.Message);
            }
            finally
            {
                MessageWriter.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes a SiteWebTemplates element with one SiteWebTemplate per available template.
        /// CompatibilityLevel, IsFarmWideTemplate and UserLicensingId come from this class's fixed
        /// empty properties, not from the template. Each template has its own try/finally. Returns
        /// true in every case.
        /// </summary>
        private bool GetWebTemplates(SPWebTemplateCollection webTemplates)
        {

            try
            {
                MessageWriter.WriteStartElement("SiteWebTemplates");
                foreach (SPWebTemplate swc in webTemplates)
                {
                    try
                    {
                        CurrentObject = swc;
                        MessageWriter.WriteStartElement("SiteWebTemplate");
                        MessageWriter.WriteElement("AllowGlobalFeaturesAssociation", swc.AllowGlobalFeatureAssociations);
                        MessageWriter.WriteElement("CompatibilityLevel", this.CompatibilityLevelWebTemplate);
                        MessageWriter.WriteElement("Description", swc.Description);
                        MessageWriter.WriteElement("DisplayCategory", swc.DisplayCategory);
                        MessageWriter.WriteElement("FileterCategory", swc.DisplayCategory);
                        MessageWriter.WriteElement("ID", swc.ID);
                        MessageWriter.WriteElement("ImageUrl", swc.ImageUrl);
                        MessageWriter.WriteElement("IsCustomTemplate", swc.IsCustomTemplate);
                        MessageWriter.WriteElement("IsFarmWideTemplate", this.IsFarmWideTemplate);
                        MessageWriter.WriteElement("IsHidden", swc.IsHidden);
                        MessageWriter.WriteElement("IsRootWebonly", swc.IsRootWebOnly);
                        MessageWriter.WriteElement("IssubwebOnly", swc.IsSubWebOnly);
                        MessageWriter.WriteElement("LCID", swc.Lcid);
                        MessageWriter.WriteElement("Name", swc.Name);
                        MessageWriter.WriteElement("SupportsMultipleUI", swc.SupportsMultilingualUI);
                        MessageWriter.WriteElement("Title", swc.Title);
                        MessageWriter.WriteElement("UserLicensingId", this.UserLicensingId);
                        MessageWriter.WriteElement("VisibilityFeatureDependencyId", swc.VisibilityFeatureDependencyId.ToString());
                    }
                    catch (System.Exception exp)
                    {
                        LogStatus(new string[] { "WebTemplates", exp.Message });
                        ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Collecting WebTemplates", exp.Message);
                    }
                    finally
                    {
                        MessageWriter.WriteEndElement();
                    }

                }

            }
            catch (System.Exception e)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Enumerating WebTemplates", e.Message);
            }
            finally
            {
                MessageWriter.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Writes one WebPart element describing the gallery file behind the item. When nobody
        /// holds the file, checkout and lock fields are written as empty strings, so every WebPart
        /// element carries the same child names. Any exception is logged and the element is still
        /// closed, so the fields after the failing one are simply absent.
        /// </summary>
        private bool GetWebParts(SPListItem item)
        {
            bool retVal = false;
            try
            {
                SPFile file = item.File;
                MessageWriter.WriteStartElement("WebPart");
                MessageWriter.WriteElement<string>("ParentFolder", file.ParentFolder.ToString());
                MessageWriter.WriteElement<string>("WebPartTitle", file.Title);
                MessageWriter.WriteElement<string>("WebPartName", file.Name);
                MessageWriter.WriteElement<string>("CharSetName", file.CharSetName);
                if (file.CheckedOutByUser != null)
                {
                    MessageWriter.WriteElement<string>("CheckedOutByUser", file.CheckedOutByUser.Name);
                    // Converts from UTC using __Web's regional time zone, so the written times
                    // depend on the web's settings, not the server's. The lock and creation times
                    // below are converted the same way.
                    MessageWriter.WriteElement<DateTime>("CheckedOutDate", this.__Web.RegionalSettings.TimeZone.UTCToLocalTime(file.CheckedOutDate));
                    MessageWriter.WriteElement<string>("CheckInComment", file.CheckInComment);
                    MessageWriter.WriteElement<SPFile.SPCheckOutType>("CheckOutType", file.CheckOutType);
                }
                else
                {
                    MessageWriter.WriteElement<string>("CheckedOutByUser", "");
                    MessageWriter.WriteElement<string>("CheckedOutDate", "");
                    MessageWriter.WriteElement<string>("CheckInComment", "");
                    MessageWriter.WriteElement<string>("CheckOutType", "");
                }
                MessageWriter.WriteElement<string>("CustomizedPageStatus", file.CustomizedPageStatus.ToString());
                MessageWriter.WriteElement<string>("DocumentLibrary", file.DocumentLibrary.Title);
                MessageWriter.WriteElement<string>("EffectiveAuditMask", file.EffectiveAuditMask.ToString());
                MessageWriter.WriteElement<string>("EffectiveRawPermissions", file.EffectiveRawPermissions.ToString());
                MessageWriter.WriteElement<string>("Generator", file.Generator);
                MessageWriter.WriteElement<string>("IconUrl", file.IconUrl);
                MessageWriter.WriteElement<bool>("InDocumentLibrary", file.InDocumentLibrary);
                MessageWriter.WriteElement<long>("Length", file.Length);
                MessageWriter.WriteElement<SPFileLevel>("Level", file.Level);
                if (file.LockedByUser != null)
                {
                    MessageWriter.WriteElement<string>("LockedByUser", file.LockedByUser.Name);
                    MessageWriter.WriteElement<DateTime>("LockedDate", this.__Web.RegionalSettings.TimeZone.UTCToLocalTime(file.LockedDate));
                    MessageWriter.WriteElement<DateTime>("LockExpires", this.__Web.RegionalSettings.TimeZone.UTCToLocalTime(file.LockExpires));
                    MessageWriter.WriteElement<SPFile.SPLockType>("LockType", file.LockType);
                }
                else
                {
                    MessageWriter.WriteElement<string>("LockedByUser", "");
                    MessageWriter.WriteElement<string>("LockedDate", "");
                    MessageWriter.WriteElement<string>("LockExpires", "");
                    MessageWriter.WriteElement<string>("LockType", "");
                }
                MessageWriter.WriteElement<int>("MajorVersion", file.MajorVersion);
                MessageWriter.WriteElement<int>("MinorVersion", file.MinorVersion);
                MessageWriter.WriteElement<string>("ModifiedBy", file.ModifiedBy.Name);
                MessageWriter.WriteElement<bool>("RequiresCheckout", file.RequiresCheckout);
                MessageWriter.WriteElement<string>("ServerRelativeUrl", file.ServerRelativeUrl);
                MessageWriter.WriteElement<DateTime>("TimeCreated", this.__Web.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeCreated));
                MessageWriter.WriteElement<DateTime>("TimeLastModified", this.__Web.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeLastModified));
                MessageWriter.WriteElement<string>("Web", file.Web.Title);
                string isWebpartType = "";
                // The upper-cased WebPartTypeName value decides the label. A value such as
                // "Microsoft.SharePoint.WebPartPages.ContentEditorWebPart" starts with MICROSOFT
                // and gives "Out of box"; anything else gives "Custom". A missing column value
                // throws here and drops the remaining fields for this part.
                if (item["WebPartTypeName"].ToString().ToUpper().StartsWith("MICROSOFT"))
                    isWebpartType = "Out of box";
                else
                    isWebpartType = "Custom";
                MessageWriter.WriteElement<string>("WebPartType", isWebpartType);

                //Get Createdby
                string CreatedBy = item["Created By"].ToString();
                // Keeps the text after the last '#', turning a lookup value such as "12;#Site
                // Owner" into "Site Owner". With no '#', LastIndexOf returns -1 and the whole
                // string is kept.
                CreatedBy = CreatedBy.Substring(CreatedBy.LastIndexOf("#") + 1);
                MessageWriter.WriteElement<string>("Author", CreatedBy);

                //Get SizeinKB
                string SizeinKB = double.Parse(string.Format(Math.Round(Convert.ToDouble(file.Length) / 1024, 2).ToString(), "#.00")) + "" ?? "";
                // SizeinKB is the file length divided by 1024 and rounded to two places. The
                // rounded number's text is used as the format string, which contains no
                // placeholder for the "#.00" argument, and is then parsed back to a double. As a
                // result, 3584 bytes are written as "3.5" and 2048 bytes as "2". The concatenation
                // never yields null, so the empty fallback is never reached.
                MessageWriter.WriteElement<string>("SizeinKB", SizeinKB == null ? "" : SizeinKB);

            }
            catch (System.Exception exp)
            {
                LogStatus(new string[] { "WebParts", exp.Message });
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "WebParts", exp.Message);
            }
            finally
            {
                MessageWriter.WriteEndElement();
            }
            return retVal;
        }

        /// <summary>
        /// Writes the web's general properties directly into the element its caller has open, one
        /// element per property. Collection-valued properties are written as counts, or as an empty
        /// string when the property is null. A few reads (alerts, modules, request-access e-mail,
        /// site administrators) have their own try, so a failure writes the exception message as
        /// the value and the rest continue. Any other exception ends the list at that property and
        /// is logged, and the method still returns true.
        /// </summary>
        private bool GetWeb(SPWeb web)
        {
            // Sets __Web again so that RegionalSettings, used in the installed-languages loop
            // below, reads this web.
            this.__Web = web;
            try
            {
                MessageWriter.WriteElement<string>("JobId", CollectorWorkItem.JID);
                MessageWriter.WriteElement<string>("ID", web.ID.ToString());
                try
                {
                    if (web.Alerts != null)
                    {
                        MessageWriter.WriteElement("Alerts", web.Alerts.Count);
                    }
                    else
                    {
                        MessageWriter.WriteElement("Alerts", "");
                    }
                }
                catch (System.Exception e)
                {
                    // The exception message becomes the Alerts value, so the element is still
                    // present.
                    MessageWriter.WriteElement("Alerts", e.Message);
                }
                MessageWriter.WriteElement("AllowAutomaticASPXPageIndexing", web.AllowAutomaticASPXPageIndexing);
                MessageWriter.WriteElement("AllowDesignerForCurrentUser", web.AllowDesignerForCurrentUser);
                MessageWriter.WriteElement("AllowMasterPageEditingForCurrentUser", web.AllowMasterPageEditingForCurrentUser);
                MessageWriter.WriteElement("AllowRevertFromTemplateForCurrentUser", web.AllowRevertFromTemplateForCurrentUser);
                MessageWriter.WriteElement("AllowRssFeeds", web.AllowRssFeeds);
                MessageWriter.WriteElement("AllowUnsafeUpdates", web.AllowUnsafeUpdates);
                // The null checks keep each element present: a consumer always finds the name,
                // holding either a number or an empty value.
                if (web.AllRolesForCurrentUser != null)
                {
                    MessageWriter.WriteElement("AllRolesForCurrentUser", web.AllRolesForCurrentUser.Count);
                }
                else
                {
                    MessageWriter.WriteElement("AllRolesForCurrentUser", "");
                }
                if (web.AllUsers != null)
                {
                    MessageWriter.WriteElement("AllUsers", web.AllUsers.Count);
                }
                else
                {
                    MessageWriter.WriteElement("AllUsers", "");
                }

                MessageWriter.WriteElement("AllWebTemplatesAllowed", web.AllWebTemplatesAllowed);
                MessageWriter.WriteElement("AlternateCssUrl", web.AlternateCssUrl);
                MessageWriter.WriteElement("AlternateHeader", web.AlternateHeader);
                MessageWriter.WriteElement("AnonymousPermMask64", Convert.ToString(web.AnonymousPermMask64));
                MessageWriter.WriteElement("AnonymousState", Convert.ToString(web.AnonymousState));
                MessageWriter.WriteElement("AppDatabaseName", this.AppDatabaseName);
                MessageWriter.WriteElement("AppDatabaseServerReferenceId", Convert.ToString(this.AppDatabaseServerReferenceId));
                MessageWriter.WriteElement("AppDatabaseTargetApplicationId", this.AppDatabaseTargetApplicationId);
                MessageWriter.WriteElement("AppInstanceId", Convert.ToString(this.AppInstanceId));
                MessageWriter.WriteElement("ASPXPageIndexed", web.ASPXPageIndexed);
                MessageWriter.WriteElement("ASPXPageIndexMode", Convert.ToString(web.ASPXPageIndexMode));
                if (web.AssociatedGroups != null)
                {
                    MessageWriter.WriteElement("AssociatedGroups", web.AssociatedGroups.Count);
                }
                else
                {
                    MessageWriter.WriteElement("AssociatedGroups", "");
                }
                if (web.AssociatedMemberGroup != null)
                {
                    MessageWriter.WriteElement("AssociatedMemberGroup", web.AssociatedMemberGroup.Name);
                }
                else
                {
                    MessageWriter.WriteElement("AssociatedMemberGroup", "");
                }
                if (web.AssociatedOwnerGroup != null)
                {
                    MessageWriter.WriteElement("AssociatedOwnerGroup", web.AssociatedOwnerGroup.Name);
                }
                else
                {
                    MessageWriter.WriteElement("AssociatedOwnerGroup", "");
                }
                if (web.AssociatedVisitorGroup != null)
                {
                    MessageWriter.WriteElement("AssociatedVisitorGroup", web.AssociatedVisitorGroup.Name);
                }
                else
                {
                    MessageWriter.WriteElement("AssociatedVisitorGroup", "");
                }
                if (web.Audit != null)
                {
                    MessageWriter.WriteElement("Audit", Convert.ToString(web.Audit.AuditFlags));
                }
                else
                {
                    MessageWriter.WriteElement("Audit", "");
                }
                if (web.Author != null)
                {
                    MessageWriter.WriteElement("Author", web.Author.Name);
                }
                else
                {
                    MessageWriter.WriteElement("Author", "");
                }
                if (web.AvailableFields != null)
                {
                    MessageWriter.WriteElement("AvailableFields", web.AvailableFields.Count);
                }
                else
                {
                    MessageWriter.WriteElement("AvailableFields", "");
                }
                MessageWriter.WriteElement("CacheAllSchema", web.CacheAllSchema);
                if (this.ClientFormWebData != null)
                {
                    MessageWriter.WriteElement<int>("ClientFormWebDataCount", this.ClientFormWebData.Count());
                }
                else
                {
                    MessageWriter.WriteElement("ClientFormWebDataCount", "");
                }
                MessageWriter.WriteElement("ClientTag", web.ClientTag);
                MessageWriter.WriteElement("Configuration", web.Configuration);
                MessageWriter.WriteElement("Created", web.Created);
                MessageWriter.WriteElement("CurrencyLocaleID", web.CurrencyLocaleID);
                if (web.CurrentChangeToken != null)
                {
                    MessageWriter.WriteElement("CurrentChangeToken", Convert.ToString(web.CurrentChangeToken.ScopeId));
                }
                else
                {
                    MessageWriter.WriteElement("CurrentChangeToken", "");
                }
                if (web.CurrentUser != null)
                {
                    MessageWriter.WriteElement("CurrentUser", web.CurrentUser.Name);
                }
                else
                {
                    MessageWriter.WriteElement("CurrentUser", "");
                }
                MessageWriter.WriteElement("CustomJavaScriptFileUrl", web.CustomJavaScriptFileUrl);
                MessageWriter.WriteElement("CustomMasterUrl", web.CustomMasterUrl);
                MessageWriter.WriteElement("CustomUploadPage", web.CustomUploadPage);
                MessageWriter.WriteElement("Description", web.Description);
                if (web.DescriptionResource != null)
                {
                    MessageWriter.WriteElement("DescriptionResource", web.DescriptionResource.Name);
                }
                else
                {
                    MessageWriter.WriteElement("DescriptionResource", "");
                }
                if (web.DocTemplates != null)
                {
                    MessageWriter.WriteElement("DocTemplates", web.DocTemplates.Count);
                }
                else
                {
                    MessageWriter.WriteElement("DocTemplates", "");
                }
                MessageWriter.WriteElement<bool>("DocumentLibraryCalloutOfficeWebAppPreviewersDisabled", DocumentLibraryCalloutOfficeWebAppPreviewersDisabled);
                MessageWriter.WriteElement("EffectivePresenceEnabled", web.EffectivePresenceEnabled);
                MessageWriter.WriteElement<bool>("EnableMinimalDownload", this.EnableMinimalDownload);
                if (web.EventReceivers != null)
                {
                    MessageWriter.WriteElement("EventReceivers", web.EventReceivers.Count);
                }
                else
                {
                    MessageWriter.WriteElement("EventReceivers", "");
                }
                MessageWriter.WriteElement("ExcludeFromOfflineClient", web.ExcludeFromOfflineClient);
                MessageWriter.WriteElement("ExecuteUrl", web.ExecuteUrl);
                MessageWriter.WriteElement("Exists", web.Exists);
                if (this.FeatureDefinitions != null)
                {
                    MessageWriter.WriteElement<int>("FeatureDefinitions", this.FeatureDefinitions.Count());
                }
                else
                {
                    MessageWriter.WriteElement("FeatureDefinitions", "");
                }
                if (web.FieldTypeDefinitionCollection != null)
                {
                    MessageWriter.WriteElement<int>("FieldTypeDefinitionCollection", web.FieldTypeDefinitionCollection.Count);
                }
                else
                {
                    MessageWriter.WriteElement("FieldTypeDefinitionCollection", "");
                }
                MessageWriter.WriteElement("FileDialogPostProcessorId", web.FileDialogPostProcessorId.ToString());
                if (web.Fields != null)
                {
                    MessageWriter.WriteElement("Files", web.Files.Count);
                }
                else
                {
                    MessageWriter.WriteElement("Files", "");
                }
                // This is the same ancestor URL that OnCollectSitePermission writes for inheriting
                // webs.
                if (web.FirstUniqueAncestorWeb != null)
                {
                    MessageWriter.WriteElement("FirstUniqueAncestorWeb", web.FirstUniqueAncestorWeb.Url);
                }
                else
                {
                    MessageWriter.WriteElement("FirstUniqueAncestorWeb", "");
                }
                if (web.FirstUniqueRoleDefinitionWeb != null)
                {
                    MessageWriter.WriteElement("FirstUniqueRoleDefinitionWeb", web.FirstUniqueRoleDefinitionWeb.Url);
                }
                else
                {
                    MessageWriter.WriteElement("FirstUniqueRoleDefinitionWeb", "");
                }
                if (web.Folders != null)
                {
                    MessageWriter.WriteElement("Folders", web.Folders.Count);
                }
                else
                {
                    MessageWriter.WriteElement("Folders", "");
                }
                // This is the same flag that OnCollectSitePermission uses to choose between the
                // unique and inherited paths.
                MessageWriter.WriteElement("HasUniqueRoleAssignments", web.HasUniqueRoleAssignments);
                MessageWriter.WriteElement("HasUniqueRoleDefinitions", web.HasUniqueRoleDefinitions);
                MessageWriter.WriteElement<bool>("HideSiteContentsLink", this.HideSiteContentsLink);
                MessageWriter.WriteElement("IncludeSupportingFolders", web.IncludeSupportingFolders);
                MessageWriter.WriteElement<string>("IndexedPropertyKeys", string.Join(",", IndexedPropertyKeys));
                MessageWriter.WriteElement("IsADAccountCreationMode", web.IsADAccountCreationMode);
                MessageWriter.WriteElement("IsADEmailEnabled", web.IsADEmailEnabled);
                MessageWriter.WriteElement<bool>("IsAppWeb", this.IsAppWeb);
                MessageWriter.WriteElement("IsMultilingual", web.IsMultilingual);
                MessageWriter.WriteElement("IsRootWeb", web.IsRootWeb);
                MessageWriter.WriteElement("Language", web.Language);
                MessageWriter.WriteElement("LastItemModifiedDate", web.LastItemModifiedDate);
                if (web.Lists != null)
                {
                    MessageWriter.WriteElement("Lists", web.Lists.Count);
                }
                else
                {
                    MessageWriter.WriteElement("Lists", "");
                }
                if (web.ListTemplates != null)
                {
                    MessageWriter.WriteElement("ListTemplates", web.ListTemplates.Count);
                }
                else
                {
                    MessageWriter.WriteElement("ListTemplates", "");
                }
                MessageWriter.WriteElement("Locale", web.Locale.ToString());
                MessageWriter.WriteElement("MasterPageReferenceEnabled", web.MasterPageReferenceEnabled);
                MessageWriter.WriteElement("MasterUrl", web.MasterUrl);
                // Reading Modules is wrapped on its own, so a failure writes the message as the
                // value instead of ending GetWeb's output.
                try
                {
                    if (web.Modules != null)
                    {
                        MessageWriter.WriteElement("Modules", web.Modules.Count.ToString());
                    }
                    else
                    {
                        MessageWriter.WriteElement("Modules", "");
                    }
                }
                catch (Exception e)
                {
                    MessageWriter.WriteElement("Modules", e.Message);
                }
                MessageWriter.WriteElement("Name", web.Name);
                MessageWriter.WriteElement("NoCrawl", web.NoCrawl);
                MessageWriter.WriteElement<string>("NonHostHeaderUrl", this.NonHostHeaderUrl);
                MessageWriter.WriteElement("OverwriteTranslationsOnChange", web.OverwriteTranslationsOnChange);
                MessageWriter.WriteElement("ParentWebId", web.ParentWebId.ToString());
                MessageWriter.WriteElement("ParserEnabled", web.ParserEnabled);
                MessageWriter.WriteElement("PortalMember", web.PortalMember);
                MessageWriter.WriteElement("PortalName", web.PortalName);
                MessageWriter.WriteElement("PortalSubscriptionUrl", web.PortalSubscriptionUrl);
                MessageWriter.WriteElement("PortalUrl", web.PortalUrl);
                MessageWriter.WriteElement("PresenceEnabled", web.PresenceEnabled);
                MessageWriter.WriteElement("Provisioned", web.Provisioned);
                MessageWriter.WriteElement("QuickLaunchEnabled", web.QuickLaunchEnabled);
                if (web.RecycleBin != null)
                {
                    MessageWriter.WriteElement("ItemsInRecycleBin", web.RecycleBin.Count);
                }
                else
                {
                    MessageWriter.WriteElement("ItemsInRecycleBin", "");
                }
                MessageWriter.WriteElement("RecycleBinEnabled", web.RecycleBinEnabled);
                // When regional settings are null, three empty elements are written so the set of
                // element names stays the same.
                if (web.RegionalSettings != null)
                {
                    MessageWriter.WriteElement("RegionalSettingsCalendarType", web.RegionalSettings.CalendarType);
                    MessageWriter.WriteElement("RegionalSettingsDateFormat", web.RegionalSettings.DateFormat);

                    string regioLanguages = string.Empty;
                    // Builds a list with a trailing comma, so languages A and B give "A,B,".
                    // Custom actions, user resources, users, view styles, workflow associations,
                    // workflows and workflow templates below use the same pattern, and an empty
                    // collection gives "".
                    foreach (SPLanguage lang in RegionalSettings)
                    {
                        regioLanguages = regioLanguages + lang.DisplayName + ",";
                    }
                    MessageWriter.WriteElement("RegionalSettingsInstalledLanguages", regioLanguages);
                }
                else
                {
                    MessageWriter.WriteElement("RegionalSettingsCalendarType", "");
                    MessageWriter.WriteElement("RegionalSettingsDateFormat", "");
                    MessageWriter.WriteElement("RegionalSettingsInstalledLanguages", "");
                }
                try
                {
                    MessageWriter.WriteElement<string>("RequestAccessEmail", web.RequestAccessEmail);
                }
                catch (System.Exception s)
                {
                    MessageWriter.WriteElement<string>("RequestAccessEmail", s.Message);
                }
                MessageWriter.WriteElement("RequestAccessEnabled", web.RequestAccessEnabled);
                MessageWriter.WriteElement<bool>("RequireDynamicCanary", this.RequireDynamicCanary);
                if (web.RootFolder != null)
                {
                    MessageWriter.WriteElement("RootFolder", web.RootFolder.Name.ToString());
                }
                else
                {
                    MessageWriter.WriteElement("RootFolder", "");
                }
                MessageWriter.WriteElement<bool>("SaveSiteAsTemplateEnabled", this.SaveSiteAsTemplateEnabled);
                MessageWriter.WriteElement("ServerRelativeUrl", web.ServerRelativeUrl);
                MessageWriter.WriteElement("ShowUrlStructureForCurrentUser", web.ShowUrlStructureForCurrentUser);
                MessageWriter.WriteElement("Site", web.Site.ID);
                List<string> lststr = new List<string>();
                // Site administrators are joined with commas and no trailing comma. If enumeration
                // fails partway, the names read so far are kept and the exception message is added
                // as the last entry.
                try
                {
                    foreach (SPUser siteadmin in web.SiteAdministrators)
                    {
                        lststr.Add(siteadmin.Name);
                    }
                }
                catch (Exception exp)
                {
                    lststr.Add(exp.Message);
                }
                MessageWriter.WriteElement("SiteAdministrators", string.Join(",", lststr.ToArray()));
                MessageWriter.WriteElement<string>("SiteClientTag", this.SiteClientTag);
                MessageWriter.WriteElement("SiteLogoDescription", web.SiteLogoDescription);
                MessageWriter.WriteElement("SiteLogoUrl", web.SiteLogoUrl);
                // SiteUserInfoList is read without a null check, so a missing list throws here and
                // ends the output at this property.
                MessageWriter.WriteElement("SiteUserInfoList", web.SiteUserInfoList.Title);
                MessageWriter.WriteElement<SPUserCollection>("SiteUsers", web.SiteUsers);
                MessageWriter.WriteElement<IEnumerable<System.Globalization.CultureInfo>>("SupportedUICultures", web.SupportedUICultures);
                MessageWriter.WriteElement("SyndicationEnabled", web.SyndicationEnabled);
                MessageWriter.WriteElement("ThemedCssFolderUrl", web.ThemedCssFolderUrl);
                MessageWriter.WriteElement("Title", web.Title);
                MessageWriter.WriteElement("TreeViewEnabled", web.TreeViewEnabled);
                MessageWriter.WriteElement("UICulture", web.UICulture.ToString());
                MessageWriter.WriteElement("UIVersion", web.UIVersion);
                MessageWriter.WriteElement("Url", web.Url);
                string customActions = string.Empty;
                foreach (SPUserCustomAction action in web.UserCustomActions)
                {
                    customActions = customActions + action.Name + ",";
                }
                MessageWriter.WriteElement("UserCustomActions", customActions);
                MessageWriter.WriteElement("UserIsSiteAdmin", web.UserIsSiteAdmin);
                MessageWriter.WriteElement("UserIsWebAdmin", web.UserIsWebAdmin);
                string userResources = string.Empty;
                foreach (SPUserResource res in web.UserResources)
                {
                    userResources = userResources + res.Name + ",";
                }
                MessageWriter.WriteElement("UserResources", userResources);
                string webUsers = string.Empty;
                foreach (SPUser users in web.Users)
                {
                    webUsers = webUsers + users.Name + ",";
                }
                MessageWriter.WriteElement("Users", webUsers);
                string viewStyles = string.Empty;
                foreach (SPViewStyle viewstyle in web.ViewStyles)
                {
                    viewStyles = viewStyles + viewstyle.Title + ",";
                }
                MessageWriter.WriteElement("ViewStyles", viewStyles);
                // Only the count of direct subwebs is written; the subwebs themselves are not
                // visited here.
                MessageWriter.WriteElement("Webs", web.Webs.Count.ToString());
                MessageWriter.WriteElement<string>("WebTemplate", web.WebTemplate);
                MessageWriter.WriteElement("WebTemplateId", web.WebTemplateId);

                string workflowAssociations = string.Empty;
                foreach (SPWorkflowAssociation workflowass in web.WorkflowAssociations)
                {
                    workflowAssociations = workflowAssociations + workflowass.Name + ",";
                }
                MessageWriter.WriteElement("WorkflowAssociations", workflowAssociations);

                string workflows = string.Empty;
                // Each workflow instance contributes its association's name, so two running
                // instances of one association list that name twice.
                foreach (SPWorkflow workflow in web.Workflows)
                {
                    workflows = workflows + workflow.ParentAssociation.Name + ",";
                }
                MessageWriter.WriteElement("Workflows", workflows);

                string workflowTemplates = string.Empty;
                foreach (SPWorkflowTemplate templates in web.WorkflowTemplates)
                {
                    workflowTemplates = workflowTemplates + templates.Name + ",";
                }
                MessageWriter.WriteElement("WorkflowTemplates", workflowTemplates);
            }
            catch (System.Exception exp)
            {
                // Logs the failure; elements already written stay in the output, and the method
                // still returns true.
                LogStatus(new string[] { "Web", exp.Message });
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Collecting General data", exp.Message);
            }
            return true;
        }

        /// <summary>
        /// Passes one field to FieldCollector. Failures are logged and swallowed, so the caller's
        /// loop over all fields continues.
        /// </summary>
        private void GetFields(FieldCollector webfield, SPField sp)
        {
            try
            {
                webfield.WriteFieldData(sp, MessageWriter);
            }
            catch (System.Exception exp)
            {
                LogStatus(new string[] { "WebFields", exp.Message });
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "SiteColumns", exp.Message);
            }
        }

        /// <summary>
        /// Has no handler: an exception from GroupCollector.GetGroup escapes to OnCollect and ends
        /// the collection run there.
        /// </summary>
        private void GetGroup(GroupCollector g, SPGroup g1)
        {
            g.GetGroup(g1, MessageWriter);
        }

        /// <summary>
        /// Writes a ContentTypes element with one ContentType element each. isContentTypeReport is
        /// written on every entry, and when true it adds ColumnReferences listing internal field
        /// names with a trailing comma, for example "Title,Body,". Nullable collections fall back
        /// to a count of 0. Resource, parent, web and folder references are read without checks, so
        /// a null there ends that entry early. Per-entry try/finally keeps the elements paired, and
        /// the method returns true in every case.
        /// </summary>
        private bool GetContentTypes(SPContentTypeCollection contentTypCol, bool isContentTypeReport)
        {
            try
            {
                MessageWriter.WriteStartElement("ContentTypes");
                foreach (SPContentType item in contentTypCol)
                {
                    try
                    {
                        this.__SPContentType = item;
                        MessageWriter.WriteStartElement("ContentType");
                        MessageWriter.WriteElement<string>("IsContentTypeReport", isContentTypeReport.ToString());
                        MessageWriter.WriteElement<string>("Description", item.Description);
                        MessageWriter.WriteElement<string>("DescriptionResource", item.DescriptionResource.Name);
                        MessageWriter.WriteElement<string>("DisplayFormTemplateName", item.DisplayFormTemplateName);
                        MessageWriter.WriteElement<string>("DisplayFormUrl", item.DisplayFormUrl);
                        MessageWriter.WriteElement<string>("DocumentTemplate", item.DocumentTemplate);
                        MessageWriter.WriteElement<string>("DocumentTemplateUrl", item.DocumentTemplateUrl);
                        MessageWriter.WriteElement<string>("EditFormTemplateName", item.EditFormTemplateName);
                        MessageWriter.WriteElement<string>("EditFormUrl", item.EditFormUrl);
                        MessageWriter.WriteElement<int>("EventReceivers", item.EventReceivers == null ? 0 : item.EventReceivers.Count);
                        MessageWriter.WriteElement<string>("FeatureId", item.FeatureId.ToString());
                        MessageWriter.WriteElement<int>("FieldLinksCount", item.FieldLinks == null ? 0 : item.FieldLinks.Count);
                        string name = string.Empty;
                        if (isContentTypeReport)
                        {
                            foreach (SPField tmp in item.Fields)
                            {
                                name = name + tmp.InternalName + ",";
                            }
                            MessageWriter.WriteElement<string>("ColumnReferences", name);
                        }
                        MessageWriter.WriteElement<string>("Group", item.Group);
                        MessageWriter.WriteElement<bool>("Hidden", item.Hidden);
                        MessageWriter.WriteElement<string>("Id", item.Id.ToString());
                        MessageWriter.WriteElement<string>("JSLink", this.JSLink);
                        MessageWriter.WriteElement<string>("MobileDisplayFormUrl", item.MobileDisplayFormUrl);
                        MessageWriter.WriteElement<string>("MobileEditFormUrl", item.MobileEditFormUrl);
                        MessageWriter.WriteElement<string>("MobileNewFormUrl", item.MobileNewFormUrl);
                        MessageWriter.WriteElement<string>("Name", item.Name);
                        MessageWriter.WriteElement<string>("NameResource", item.NameResource.Name);
                        MessageWriter.WriteElement<string>("NewDocumentControl", item.NewDocumentControl);
                        MessageWriter.WriteElement<string>("NewFormTemplateName", item.NewFormTemplateName);
                        MessageWriter.WriteElement<string>("NewFormUrl", item.NewFormUrl);
                        MessageWriter.WriteElement<string>("Parent", item.Parent.Name);
                        MessageWriter.WriteElement<string>("ParentWeb", item.ParentWeb.Url);
                        MessageWriter.WriteElement<bool>("ReadOnly", item.ReadOnly);
                        MessageWriter.WriteElement<bool>("RequireClientRenderingOnNew", item.RequireClientRenderingOnNew);
                        MessageWriter.WriteElement<string>("ResourceFolder", item.ResourceFolder.ToString());
                        MessageWriter.WriteElement<string>("Scope", item.Scope);
                        MessageWriter.WriteElement<bool>("Sealed", item.Sealed);
                        MessageWriter.WriteElement<int>("Version", item.Version);
                        MessageWriter.WriteElement<int>("WorkflowAssociationsCount", item.WorkflowAssociations == null ? 0 : item.WorkflowAssociations.Count);
                    }
                    catch (System.Exception exp)
                    {
                        LogStatus(new string[] { "ContentTypes", exp.Message });
                        ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Collecting ContentType data", exp.Message);
                    }
                    finally
                    {
                        MessageWriter.WriteEndElement();

                    }
                }
            }
            catch (System.Exception exp)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Enumarating ContentType data", exp.Message);
            }
            finally
            {
                MessageWriter.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes a WebPermissionLevels element with one Level per role definition of the web. Each
        /// level has its own try/finally, so one failure does not stop the rest. Returns true in
        /// every case.
        /// </summary>
        private bool GetPermissionLevels(SPRoleDefinitionCollection roleDef)
        {
            try
            {
                MessageWriter.WriteStartElement("WebPermissionLevels");
                foreach (SPRoleDefinition role in roleDef)
                {
                    try
                    {
                        MessageWriter.WriteStartElement("Level");
                        MessageWriter.WriteElement<int>("Id", role.Id);
                        MessageWriter.WriteElement<string>("Name", role.Name);
                        MessageWriter.WriteElement<SPBasePermissions>("BasePermissions", role.BasePermissions);
                        MessageWriter.WriteElement<string>("Description", role.Description);
                        MessageWriter.WriteElement<bool>("Hidden", role.Hidden);
                        MessageWriter.WriteElement<int>("Order", role.Order);
                        MessageWriter.WriteElement<SPRoleType>("Type", role.Type);
                    }
                    catch (System.Exception exp)
                    {
                        LogStatus(new string[] { "PermissionLevels", exp.Message });
                        ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Collecting permission levels", exp.Message);
                    }
                    finally
                    {
                        MessageWriter.WriteEndElement();

                    }
                }
            }

            catch (System.Exception e)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Enumerating permission levels", e.Message);
            }
            finally
            {
                MessageWriter.WriteEndElement();

            }
            return true;
        }

        /// <summary>
        /// Writes both template collections into a single CustomListTemplates element, the web's
        /// gallery first and the custom ones second, using identical Listtemplate entries. Apart
        /// from their position, entries carry no marker of their source except the template's own
        /// IsCustomTemplate value. Each entry has its own try/finally. Returns true in every case.
        /// </summary>
        private bool GetListTemplates(SPListTemplateCollection list, SPListTemplateCollection customtemplist)
        {
            try
            {
                MessageWriter.WriteStartElement("CustomListTemplates");
                foreach (SPListTemplate customtemp in list)
                {

                    try
                    {
                        MessageWriter.WriteStartElement("Listtemplate");
                        MessageWriter.WriteElement<bool>("AllowFolderCreation", customtemp.AllowsFolderCreation);
                        MessageWriter.WriteElement<string>("BaseType", customtemp.BaseType.ToString());
                        MessageWriter.WriteElement<string>("CategoryType", customtemp.CategoryType.ToString());
                        MessageWriter.WriteElement("Description", customtemp.Description);
                        MessageWriter.WriteElement<string>("DocumentTemplate", customtemp.DocumentTemplate);
                        MessageWriter.WriteElement<string>("EditPage", customtemp.EditPage);
                        MessageWriter.WriteElement<string>("FeatureID", customtemp.FeatureId.ToString());
                        MessageWriter.WriteElement<bool>("Hidden", customtemp.Hidden);
                        MessageWriter.WriteElement<string>("ImageUrl", customtemp.ImageUrl);
                        MessageWriter.WriteElement<string>("InternalName", customtemp.InternalName);
                        MessageWriter.WriteElement<bool>("IsCustomTemplate", customtemp.IsCustomTemplate);
                        MessageWriter.WriteElement<string>("Name", customtemp.Name);
                        MessageWriter.WriteElement<string>("NewPage", customtemp.NewPage);
                        MessageWriter.WriteElement<bool>("OnQuickLaunch", customtemp.OnQuickLaunch);
                        MessageWriter.WriteElement<string>("Type", customtemp.Type.ToString());
                        MessageWriter.WriteElement<bool>("Unique", customtemp.Unique);
                    }
                    catch (System.Exception exp)
                    {
                        LogStatus(new string[] { "WebListTemplates", exp.Message });
                        ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Collecting CustomListTemplates ", exp.Message);
                    }
                    finally
                    {
                        MessageWriter.WriteEndElement();
                    }
                }
                // Both loops share the outer try, so a failure while enumerating the first
                // collection also skips this second loop.
                foreach (SPListTemplate customtemp in customtemplist)
                {

                    try
                    {
                        MessageWriter.WriteStartElement("Listtemplate");
                        MessageWriter.WriteElement<bool>("AllowFolderCreation", customtemp.AllowsFolderCreation);
                        MessageWriter.WriteElement<string>("BaseType", customtemp.BaseType.ToString());
                        MessageWriter.WriteElement<string>("CategoryType", customtemp.CategoryType.ToString());
                        MessageWriter.WriteElement("Description", customtemp.Description);
                        MessageWriter.WriteElement<string>("DocumentTemplate", customtemp.DocumentTemplate);
                        MessageWriter.WriteElement<string>("EditPage", customtemp.EditPage);
                        MessageWriter.WriteElement<string>("FeatureID", customtemp.FeatureId.ToString());
                        MessageWriter.WriteElement<bool>("Hidden", customtemp.Hidden);
                        MessageWriter.WriteElement<string>("ImageUrl", customtemp.ImageUrl);
                        MessageWriter.WriteElement<string>("InternalName", customtemp.InternalName);
                        MessageWriter.WriteElement<bool>("IsCustomTemplate", customtemp.IsCustomTemplate);
                        MessageWriter.WriteElement<string>("Name", customtemp.Name);
                        MessageWriter.WriteElement<string>("NewPage", customtemp.NewPage);
                        MessageWriter.WriteElement<bool>("OnQuickLaunch", customtemp.OnQuickLaunch);
                        MessageWriter.WriteElement<string>("Type", customtemp.Type.ToString());
                        MessageWriter.WriteElement<bool>("Unique", customtemp.Unique);
                    }
                    catch (System.Exception exp)
                    {
                        LogStatus(new string[] { "WebListTemplates", exp.Message });
                        ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Collecting CustomListTemplates ", exp.Message);
                    }
                    finally
                    {
                        MessageWriter.WriteEndElement();
                    }
                }

            }

            catch (System.Exception e)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Enumerating CustomListTemplates ", e.Message);
            }
            finally
            {
                MessageWriter.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes one RoleDefinition element for a role definition and a principal, with sType
        /// becoming AccountType. With userFlag false it adds a Group block, which needs g; Member
        /// is the login of u when a member user is given, otherwise empty. With userFlag true it
        /// adds a User block, which needs u, and member becomes the Member text. A null g or u on
        /// the chosen branch throws, is logged, and the element is still closed. Returns true in
        /// every case.
        /// </summary>
        private bool GetPermissionInformation(SPRoleDefinition rd, SPUser u, SPGroup g, bool userFlag, string member, string sType)
        {
            try
            {
                MessageWriter.WriteStartElement("RoleDefinition");
                MessageWriter.WriteElement<SPBasePermissions>("BasePermissions", rd.BasePermissions);
                MessageWriter.WriteElement<string>("Description", rd.Description);
                MessageWriter.WriteElement<bool>("Hidden", rd.Hidden);
                MessageWriter.WriteElement<int>("Id", rd.Id);
                MessageWriter.WriteElement<string>("Name", rd.Name);
                MessageWriter.WriteElement<int>("Order", rd.Order);
                MessageWriter.WriteElement<SPWeb>("ParentWeb", rd.ParentWeb);
                MessageWriter.WriteElement<SPRoleType>("Type", rd.Type);
                MessageWriter.WriteElement<string>("Xml", rd.Xml);
                MessageWriter.WriteElement<string>("AccountType", sType);

                if (userFlag == false)
                {
                    MessageWriter.WriteStartElement("Group");
                    MessageWriter.WriteElement<string>("Name", g.Name);
                    MessageWriter.WriteElement<int>("ID", g.ID);
                    MessageWriter.WriteElement<string>("Description", g.Description);
                    MessageWriter.WriteElement<SPMember>("Owner", g.Owner);

                    if (u != null)
                    {
                        MessageWriter.WriteElement<string>("Member", u.LoginName);
                    }
                    else
                    {
                        MessageWriter.WriteElement<string>("Member", "");
                    }
                    MessageWriter.WriteEndElement();
                }
                else
                {
                    MessageWriter.WriteStartElement("User");
                    MessageWriter.WriteElement<string>("Name", u.Name);
                    MessageWriter.WriteElement<int>("ID", u.ID);
                    MessageWriter.WriteElement<string>("LoginName", u.LoginName);
                    MessageWriter.WriteElement<string>("Member", member);
                    MessageWriter.WriteEndElement();
                }
            }

            catch (System.Exception exp)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Collecting SitePermission", exp.Message);
            }
            finally
            {
                MessageWriter.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes a Features element with one Feature per entry of the collection. Titles and
        /// descriptions are localized with a CultureInfo built from GetLocaleId. Activation
        /// dependencies are looked up by ID among the farm's feature definitions, and their display
        /// names are joined with "\r\n," between them, so dependencies A and B give "A\r\n,B". Each
        /// feature has its own try/finally.
        /// </summary>
        private bool GetFeatures(SPFeatureCollection InfoFeatures)
        {
            int inInstalledFeatureCount = InfoFeatures.Count;
            if (InfoFeatures != null)
            {
                try
                {
                    MessageWriter.WriteStartElement("Features");
                    CultureInfo culture = new CultureInfo(GetLocaleId());
                    foreach (SPFeature feature in InfoFeatures)
                    {
                        try
                        {
                            MessageWriter.WriteStartElement("Feature");
                            SPFeatureDefinition definition = feature.Definition;
                            SPFeatureDependencyCollection colDependency = definition.ActivationDependencies;
                            MessageWriter.WriteElement<bool>("ActivateOnDefault", definition.ActivateOnDefault);
                            MessageWriter.WriteElement<string>("AlwaysForceInstall", definition.AlwaysForceInstall.ToString());
                            MessageWriter.WriteElement<bool>("AutoActivateInCentralAdmin", definition.AutoActivateInCentralAdmin);
                            List<string> dependentFeatures = new List<string>();
                            foreach (SPFeatureDependency dp in colDependency)
                            {
                                // If the farm lookup yields no definition, reading DisplayName
                                // fails, and that feature's remaining fields are skipped by its
                                // handler.
                                dependentFeatures.Add(definition.Farm.FeatureDefinitions[dp.FeatureId].DisplayName);
                            }
                            MessageWriter.WriteElement<string>("ActivationDependencyFeature", string.Join("\r\n,", dependentFeatures.ToArray()));
                            MessageWriter.WriteElement<string>("CompatibilityLevel", "");
                            MessageWriter.WriteElement<string>("DefaultResourceFile", definition.DefaultResourceFile);
                            MessageWriter.WriteElement<string>("DisplayName", definition.DisplayName);
                            MessageWriter.WriteElement<string>("Description", definition.GetDescription(culture));
                            MessageWriter.WriteElement<string>("FolderName", definition.DisplayName);
                            MessageWriter.WriteElement<bool>("Hidden", definition.Hidden);
                            MessageWriter.WriteElement<string>("Id", definition.Id.ToString());
                            MessageWriter.WriteElement<string>("Name", definition.GetTitle(culture));
                            MessageWriter.WriteElement<string>("Scope", feature.FeatureDefinitionScope.ToString());
                            MessageWriter.WriteElement<string>("Status", definition.Status.ToString());
                            MessageWriter.WriteElement<string>("Version", definition.Version.Major.ToString() + "." + definition.Version.Minor.ToString());
                        }
                        catch (System.Exception exp)
                        {
                            ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Collecting Features data", exp.Message);
                        }
                        finally
                        {
                            MessageWriter.WriteEndElement();
                        }
                    }
                }
                catch (System.Exception e)
                {
                    LogStatus(new string[] { "WebFeatures", e.Message });
                    ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "Enumarating Features", e.Message);
                }
                finally
                {
                    MessageWriter.WriteEndElement();
                }
            }
            return true;
        }

        /// <summary>
        /// Returns the LCID of the server's global language. If reading it throws, the method falls
        /// back to the current thread's UI culture LCID, so GetFeatures still gets a culture to
        /// localize with.
        /// </summary>
        internal int GetLocaleId()
        {
            int localeId = 0;
            try
            {
                localeId = SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (System.Exception exp)
            {
                localeId = System.Globalization.CultureInfo.CurrentUICulture.LCID;
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetSharePointLocaleID", exp.Message);
            }
            return localeId;
        }

        /// <summary>
        /// Same lookup as GetLocaleId but with no fallback: on failure the value stays 0, and 0 is
        /// what GetAvailableWebTemplates receives. LCIDs are positive, so the unsigned conversion
        /// does not overflow.
        /// </summary>
        internal uint GetLocaleIdUnsigned()
        {
            int localeId = 0;
            try
            {
                localeId = SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (System.Exception exp)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetSharePointLocaleID", exp.Message);
            }
            return Convert.ToUInt32(localeId);
        }

        /// <summary>
        /// Returns "AD group" for a domain group and "User" otherwise. The label is set before any
        /// lookup, so a later failure in the Active Directory expansion still returns "AD group";
        /// only an exception while reading IsDomainGroup leaves "". For a domain group with a
        /// configured directory server, the group's SID comes from the Sid attribute of its
        /// SharePoint XML, or from the second '|'-separated part of LoginName when that attribute
        /// is empty. GetADGroupMembers then appends the members to memberCollection.
        /// </summary>
        private string GetAccountType(SPUser user, List<string> memberCollection)
        {
            string account_Type = "";
            try
            {
                if (user.IsDomainGroup)
                {
                    account_Type = "AD group";
                    string GCserverName = "";
                    string Username = "";
                    string Password = "";
                    // The connect option string is used as the global catalog server name. When it
                    // is empty, no lookup happens and memberCollection stays empty.
                    GCserverName = CollectorWorkItem.DirectoryServerConnectOption;
                    if (!string.IsNullOrEmpty(GCserverName))
                    {
                        string sValue = null;
                        XmlDocument sXMLdoc = new XmlDocument();
                        sXMLdoc.LoadXml(user.Xml);
                        if (sXMLdoc != null)
                        {
                            // If the Sid attribute is absent, the attribute lookup returns null
                            // and this line throws. The catch logs it, and the label stays "AD
                            // group".
                            sValue = sXMLdoc.FirstChild.Attributes["Sid"].Value.ToString();
                            if (string.IsNullOrEmpty(sValue))
                            {
                                // Taking index 1 of the split throws when LoginName contains no
                                // '|'. That failure is logged by the catch below.
                                sValue = user.LoginName.Split('|')[1];
                            }
                            GetADGroupMembers(GCserverName, Username, Password, user.Name, sValue, ref memberCollection);
                        }
                        else
                        {
                            ErrorLogHost.ErrorLogger.GetLogger().LogException("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()");
                        }
                        sXMLdoc = null;
                    }
                }
                else
                {
                    account_Type = "User";
                }
            }
            catch (System.Exception e)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("SiteReportCategory", "GetAccountType()", e.Message + " - " + user.Name);
            }
            return account_Type;
        }

        public bool GetServerSettingsfromXML(string xmlFilePath, string sqlServerName, string sqlAuthenticationMode, string sqlUserName,
                                    string sqlpassword, string exportPath, string exportFormat, ref string directoryServerName,
                                    ref string directoryServerConnectOption, ref string directoryServerUserName, ref string directoryServerPassword)
        {
            bool bsuccess = false;

            try
            {
                bsuccess = true;
            }
            catch (System.Exception e)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetServerSettingsFromXML()", e.Message);
            }
            return bsuccess;
        }

        /// <summary>
        /// Escapes the characters that carry meaning in an LDAP search filter as a backslash plus
        /// two hex digits, so the value is matched literally. For example, "a*b(c)" becomes
        /// "a\2ab\28c\29". Null or empty input is returned unchanged.
        /// </summary>
        private static string EscapeLdapFilterValue(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }
            StringBuilder escaped = new StringBuilder();
            foreach (char c in value)
            {
                switch (c)
                {
                    case '\\': escaped.Append("\\5c"); break;
                    case '*': escaped.Append("\\2a"); break;
                    case '(': escaped.Append("\\28"); break;
                    case ')': escaped.Append("\\29"); break;
                    case '\0': escaped.Append("\\00"); break;
                    default: escaped.Append(c); break;
                }
            }
            return escaped.ToString();
        }

        /// <summary>
        /// Expands one Active Directory group into member names appended to memberCollection. It
        /// binds to the global catalog's RootDSE, reads DefaultNamingContext, and searches the
        /// whole subtree below it for a group whose objectSid equals sidValue. It then binds over
        /// LDAP to each DN in that group's member attribute. A member's CN is translated to
        /// DOMAIN\name when it parses as an account SID; otherwise the CN text is kept. Every stage
        /// logs and swallows its own exception, so nothing is thrown to the caller.
        /// </summary>
        public void GetADGroupMembers(string GCName, string userName, string password, string groupName, string sidValue, ref List<string> memberCollection)
        {
            System.DirectoryServices.DirectoryEntry entry = null;
            DirectorySearcher schSearcher = null;
            string adPath = "";
            string rootNamingContext = "";
            string[] properties = { "name", "objectsid", "member" };
            string filter = "(&(ObjectClass=group)(objectSid=" + EscapeLdapFilterValue(sidValue) + "))";
            adPath = "GC://" + GCName;
            if (!string.IsNullOrEmpty(GCName))
            {
                adPath = adPath + "/";
            }
            adPath = adPath + "RootDSE";
            try
            {
                entry = new DirectoryEntry(adPath);


                try
                {
                    rootNamingContext = entry.Properties["DefaultNamingContext"].Value.ToString();
                }
                catch (System.Exception exp)
                {
                    ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetADGroupMembers()", "Error in retrieving naming context", exp.Message, adPath);
                }
                adPath = "GC://" + GCName;
                if (!string.IsNullOrEmpty(rootNamingContext))
                {
                    if (!string.IsNullOrEmpty(GCName))
                    {
                        adPath = adPath + "/";
                    }
                    adPath = adPath + rootNamingContext;
                }
                entry = null;
                try
                {
                    entry = new DirectoryEntry(adPath);

                    try
                    {
                        // The filter matches group objects with the given SID, loading only name,
                        // objectsid and member. Subtree scope searches below the base at any
                        // depth.
                        schSearcher = new DirectorySearcher(entry, filter, properties, System.DirectoryServices.SearchScope.Subtree);
                        SearchResultCollection results = null;
                        try
                        {
                            results = schSearcher.FindAll();
                            // With no match, the group name is logged and memberCollection is left
                            // untouched.
                            if (results.Count >= 1)
                            {
                                foreach (SearchResult result in results)
                                {
                                    if (result.Properties["member"].Count >= 1)
                                    {
                                        foreach (Object memberCollectionObject in result.Properties["member"])
                                        {
                                            string user = memberCollectionObject.ToString();
                                            try
                                            {
                                                entry = null;
                                                adPath = "LDAP://" + GCName;
                                                if (!string.IsNullOrEmpty(GCName))
                                                {
                                                    adPath = adPath + "/";
                                                }
                                                adPath = adPath + user;
                                                entry = new DirectoryEntry(adPath);

                                                try
                                                {
                                                    user = entry.Name;
                                                    // For a relative name such as "CN=Sales Team", "CN="
                                                    // sits at index 0, so the substring starts at 3 with
                                                    // length Length-3, leaving "Sales Team".
                                                    user = user.Substring(user.IndexOf("CN=") + 3, user.Length - 3);
                                                    SecurityIdentifier sid = null;
                                                    Type ntAccountType = typeof(NTAccount);
                                                    try
                                                    {
                                                        // A CN that is itself a SID string, as for foreign
                                                        // security principals, parses here and, if it is an
                                                        // account SID, is translated to DOMAIN\name. A CN
                                                        // that is not a SID makes the constructor throw;
                                                        // that is logged, and the CN text is kept.
                                                        sid = new SecurityIdentifier(user);
                                                        if (sid.IsAccountSid())
                                                        {
                                                            // Translate from SID to UserName
                                                            user = sid.Translate(ntAccountType).ToString();
                                                        }
                                                    }
                                                    catch (System.Exception exp)
                                                    {
                                                        ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetADGroupMembers()", "Error in finding name of SID", exp.Message, user);
                                                    }
                                                    ntAccountType = null;
                                                    sid = null;
                                                    entry = null;
                                                }
                                                catch (System.Exception exp)
                                                {
                                                    ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetADGroupMembers()", "Error in find of Native Path  to retrieve member properties", exp.Message, adPath);
                                                }
                                            }
                                            catch (System.Exception exp)
                                            {
                                                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetADGroupMembers()", "Error in find of ads path to retrieve member properties", exp.Message, adPath);
                                            }
                                            // Runs after the inner handlers, so each member DN
                                            // adds exactly one entry. That entry is the translated
                                            // account name, the CN text, or the raw DN when
                                            // reading the member's name failed.
                                            memberCollection.Add(user);
                                        }

                                    }
                                    else
                                    {

                                        ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetADGroupMembers()", "No members found for the given group", groupName);
                                    }
                                }
                            }
                            else
                            {

                                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetADGroupMembers()", "No matching group found, since search result is zero", groupName);
                            }
                            results.Dispose();
                            results = null;
                        }
                        catch (System.Exception exp)
                        {
                            ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetADGroupMembers()", "Error in find of ads path to retrieve properties", exp.Message, adPath);
                        }
                    }
                    catch (System.Exception exp)
                    {
                        ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetADGroupMembers()", "Error in search of ads path to retrieve properties", exp.Message, adPath);
                    }
                    schSearcher = null;
                }
                catch (System.Exception exp)
                {
                    ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetADGroupMembers()", "Error in binding to ads path to retrieve properties", exp.Message, adPath);
                }
                entry = null;
            }
            catch (System.Exception exp)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetADGroupMembers()", "Error in binding to ads path to retrieve naming context", exp.Message, adPath);
            }
            entry = null;
        }
        /// <summary>
        /// Converts between a DOMAIN\name form and a "cn=name,dc=DOMAIN,cn=admin" form:
        /// userNameFormat 1 produces the cn form and 0 produces the backslash form. Null or empty
        /// input, or any other format value, returns an empty string. An exception during
        /// conversion returns null.
        /// </summary>
        public string GetUserNameinADORNTFormat(int userNameFormat, string userNameinNTFormat)
        {
            string returnValue = null;
            try
            {
                string convertedFormat = "";
                string[] components = null;
                if (!string.IsNullOrEmpty(userNameinNTFormat))
                {
                    if (userNameFormat == 1)
                    {
                        convertedFormat = userNameinNTFormat;
                        // IndexOf returns -1 when there is no backslash, which also passes this
                        // test; Split then gives one component and the name is returned unchanged.
                        // For example, "DOM\svc" gives "cn=svc,dc=DOM,cn=admin".
                        if (userNameinNTFormat.IndexOf("\\") != 0)
                        {
                            //converts DOMAIN\USERNAME Or GROUP to "cn=joe,dc=fabrikam,cn=admin"
                            components = userNameinNTFormat.Split('\\');
                            if (components.Length > 1)
                            {
                                convertedFormat = "cn=" + components[1] + ",dc=" + components[0] + ",cn=admin";
                            }
                        }
                        else if (userNameinNTFormat.IndexOf(",cn=admin") == 0)
                        {
                            convertedFormat = userNameinNTFormat + ",cn=admin";
                        }
                        else
                        {
                            convertedFormat = userNameinNTFormat;
                        }
                    }
                    else if (userNameFormat == 0)
                    {
                        //'cn=joe,dc=fabrikam,cn=admin' => Fabrikam\\Joe
                        convertedFormat = userNameinNTFormat;


                        // IndexOf is -1 when ",cn=admin" is absent, so this branch runs unless the
                        // text starts with ",cn=admin". For example, "cn=svc,dc=DOM,cn=admin" is
                        // stripped to "svc,DOM" and becomes "DOM\svc". An input with no comma,
                        // such as "svc", leaves one component, so components[1] throws and the
                        // method returns null.
                        if (userNameinNTFormat.IndexOf(",cn=admin") != 0)
                        {
                            userNameinNTFormat = userNameinNTFormat.Replace(",cn=admin", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("cn=", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("dc=", "");
                            components = userNameinNTFormat.Split(',');
                            convertedFormat = components[1] + "\\" + components[0];
                        }
                        else if (userNameinNTFormat.IndexOf(",dc=") != 0)
                        {
                            userNameinNTFormat = userNameinNTFormat.Replace(",cn=admin", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("cn=", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("dc=", "");
                            components = userNameinNTFormat.Split(',');
                            convertedFormat = components[1] + "\\" + components[0];
                        }
                        else
                        {
                            convertedFormat = userNameinNTFormat;
                        }
                    }
                }
                returnValue = convertedFormat;
                return returnValue;
            }
            catch (System.Exception)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogException("WebDataCollector", "GetUserNameinADORNTFormat()");
            }
            return returnValue;
        }
    }
}
