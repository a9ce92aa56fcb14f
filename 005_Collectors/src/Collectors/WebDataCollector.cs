/*
 * Reads one SharePoint web's configuration and writes it as an XML report through XmlWriter2.
 * OnCollect opens the site collection as a user chosen by the request, writes a fixed block of web
 * properties, then adds the sections that its ba values select. The writers share the fields
 * currentWeb, ct and _webtemplate, and the public pass-through properties read those fields, so
 * each writer sets its field before using them. Most sections open an element, close it in a
 * finally block, log per-item failures and move on. Domain-group members can be resolved by SID
 * through a directory search.
 */
using System;
using System.IO;
using System.Xml;
using System.Linq;
using System.Globalization;
using System.Collections;
using System.Collections.Generic;
using System.Security.Principal;
using System.ServiceModel.Syndication;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Workflow;
using Microsoft.SharePoint.WebPartPages;
using ReportCollection;
using System.Configuration;
using Microsoft.SharePoint.Utilities;
using ErrorLogHost;
using System.DirectoryServices; 
using System.Security;
using System.Runtime.InteropServices;

namespace Collectors
{
    /// <summary>
    /// State lives for a single OnCollect run. The SharePoint objects in the fields below are
    /// assigned during collection, read by the pass-through properties, and released in OnCollect's
    /// finally block. That block also closes the writer, so one instance produces one report.
    /// </summary>
    internal class WebDataCollector : CollectorBase
    {
        /// <summary>
        /// Site collection opened under the impersonated user's token. The report's SPWeb is opened
        /// from it, the inherited-permission branch reads its RootWeb, and OnCollect's finally
        /// block disposes it.
        /// </summary>
        private SPSite web_App;
        /// <summary>
        /// Root web of web_App. It is assigned only when a web inherits its permissions and the
        /// request flags call for the root web's groups and users instead of an Inherited record.
        /// </summary>
        private SPWeb rootWeb;

        /// <summary>
        /// The web being reported. OnCollect assigns it after opening the web, WriteData(SPWeb)
        /// assigns it again, and the permission writers read its RoleAssignments, Url and Title.
        /// The properties from AppDatabaseName to SiteClientTag dereference it, so reading them
        /// before it is set throws NullReferenceException.
        /// </summary>
        SPWeb currentWeb;
        /// <summary>
        /// User found by ID in the first phase of OnCollect. Its UserToken reopens the site
        /// collection, so everything written afterwards is read with that user's rights.
        /// </summary>
        SPUser somUser;
        /// <summary>
        /// Content type currently being written. WriteData(SPContentTypeCollection) sets it at the
        /// top of each iteration, so the JSLink property returns the value for that same content
        /// type.
        /// </summary>
        SPContentType ct;
        /// <summary>
        /// Web template currently being written. The template loop sets it before reading
        /// CompatibilityLevelWebTemplate, IsFarmWideTemplate and UserLicensingId, and all three
        /// dereference it.
        /// </summary>
        SPWebTemplate _webtemplate;

        /// <summary>
        /// LCID passed to GetAvailableWebTemplates. It comes from GetServerLcidAsUInt, which yields
        /// 0 when the server language cannot be read, so the template query then runs with 0.
        /// </summary>
        uint webTemplateLcid;

        /// <summary>
        /// These getters forward to currentWeb, and WriteData(SPWeb) uses them in place of direct
        /// myweb reads. That method first assigns currentWeb = myweb, so both refer to the same web
        /// while it runs.
        /// </summary>
        public string AppDatabaseName { get { return currentWeb.AppDatabaseName; } }
        public string AppDatabaseTargetApplicationId { get { return currentWeb.AppDatabaseTargetApplicationId; } }
        public Guid AppDatabaseServerReferenceId { get { return currentWeb.AppDatabaseServerReferenceId; } }
        public Guid AppInstanceId { get { return currentWeb.AppInstanceId; } }
        /// <summary>
        /// Returns the web's dictionary unchanged. WriteData(SPWeb) writes only its entry count, or
        /// an empty element when it is null.
        /// </summary>
        public Dictionary<string, object> ClientFormWebData { get { return currentWeb.ClientFormWebData; } }

        public bool DocumentLibraryCalloutOfficeWebAppPreviewersDisabled { get { return currentWeb.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled; } }
        public bool EnableMinimalDownload { get { return currentWeb.EnableMinimalDownload; } }
        /// <summary>
        /// Feature definitions reached through currentWeb. The general data block writes only their
        /// number, using LINQ Count().
        /// </summary>
        public Microsoft.SharePoint.Administration.SPFeatureDefinitionCollection FeatureDefinitions { get { return currentWeb.FeatureDefinitions; } }
        public bool HideSiteContentsLink { get { return currentWeb.HideSiteContentsLink; } }
        public ISet<string> IndexedPropertyKeys { get { return currentWeb.IndexedPropertyKeys; } }
        public bool IsAppWeb { get { return currentWeb.IsAppWeb; } }
        public string NonHostHeaderUrl { get { return currentWeb.NonHostHeaderUrl; } }   
        /// <summary>
        /// This returns only the installed-language list of currentWeb's regional settings.
        /// WriteData(SPWeb) enumerates it to build the RegionalSettingsInstalledLanguages text.
        /// </summary>
        public SPLanguageCollection RegionalSettings { get { return currentWeb.RegionalSettings.InstalledLanguages; } }      	
        public bool RequireDynamicCanary { get { return currentWeb.RequireDynamicCanary; } }
        public bool SaveSiteAsTemplateEnabled{ get { return currentWeb.SaveSiteAsTemplateEnabled; } }
        public string SiteClientTag { get { return currentWeb.SiteClientTag; } }
        /// <summary>
        /// Reads ct, so it yields the JSLink of whichever content type the loop assigned last.
        /// </summary>
        public string JSLink { get { return ct.JSLink; } }
        /// <summary>
        /// Both template getters turn _webtemplate values into text with ToString. The XML
        /// therefore receives "True" or "False" for the farm-wide flag rather than a typed boolean.
        /// </summary>
        public string CompatibilityLevelWebTemplate { get { return _webtemplate.CompatibilityLevel.ToString(); } }
        public string IsFarmWideTemplate { get { return _webtemplate.IsFarmWideTemplate.ToString(); } }
        /// <summary>
        /// The null check comes before ToString. Without it, a template with no licensing ID would
        /// throw inside the template loop and lose the rest of that SiteWebTemplate element. A null
        /// ID yields an empty string.
        /// </summary>
        public string UserLicensingId { get {
            if(_webtemplate.UserLicensingId ==null){
                return "";
            }
            return _webtemplate.UserLicensingId.ToString(); 
            } }
       
        /// <summary>
        /// Built once in the constructor from the user's Personal folder plus two fixed subfolder
        /// names.
        /// </summary>
        public string CommonAppDataPath;

        /// <summary>
        /// Passes the collector name and the request manager to the base constructor and keeps the
        /// manager in dauUI. Every method reads its request values from dauUI: the site address,
        /// the web and user IDs, the section selection and the flags.
        /// </summary>
        internal WebDataCollector(ReportRequestManager s) : base("WebDataCollector", s)
        {
            // Joined with literal backslashes, not Path.Combine. Example: a Personal folder of
            // D:\Docs gives D:\Docs\GenC2\ServerSettings.
            this.CommonAppDataPath = string.Format("{0}\\{1}\\{2}", new object[]{ Environment.GetFolderPath(Environment.SpecialFolder.Personal), "GenC2", "ServerSettings" });
            dauUI = s;
        }

        /// <summary>
        /// Runs in two phases: first resolve a user with the process's own identity, then reopen
        /// the site as that user and write the report. result holds whatever the last selected
        /// section returned. With only Users selected it ends as WriteData(Users)'s value; an
        /// exception before the first section leaves it false.
        /// </summary>
        protected override bool OnCollect()
        {
            bool result = false;

            try
            {
                // First phase. dauUI.bd goes to the SPSite constructor and dauUI.be is converted
                // to an int user ID. A non-numeric value makes Convert.ToInt32 throw
                // FormatException, and an unknown ID makes GetByID throw. Both land in the outer
                // catch, and OnCollect returns false.
                using (SPSite spsite = new SPSite(dauUI.bd))
                {
                    web_App = spsite;
                    using (SPWeb spweb = spsite.OpenWeb())
                    {
                        // The user is looked up in AllUsers of the web that OpenWeb() returns for
                        // the address in dauUI.bd, before any impersonation takes place.
                        somUser = spweb.AllUsers.GetByID(Convert.ToInt32(dauUI.be));
                    }
                }

                // Second phase. Opening SPSite with somUser.UserToken impersonates that user, and
                // OpenWeb(dauUI.bc) selects the web inside this site collection. From here on,
                // access checks in every writer apply to that user, not to the process account.
                web_App = new SPSite(dauUI.bd, somUser.UserToken);
                using (SPWeb spweb2 = web_App.OpenWeb(dauUI.bc))
                {
                    // Must be assigned before WriteData and the section writers run. The
                    // pass-through properties and the permission writers read currentWeb, not
                    // spweb2.
                    currentWeb = spweb2;
                    // Resulting outline: Data holds ReportName, Scope set to Web, and a Web
                    // element. Web begins with JID, the site collection URL and ID, and the web's
                    // URL, followed by the general properties and the selected sections in the
                    // order below.
                    XmlWriter2.WriteStartElement("Data");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "ReportName", dauUI.bn);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Scope", "Web");
                    XmlWriter2.WriteStartElement("Web");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "JID", dauUI.bb);
                    // SiteCollectionUrl and SiteCollectionID come from web_App, while SiteUrl
                    // comes from the opened web. A subweb's report therefore carries both its own
                    // URL and its site collection's.
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "SiteCollectionUrl", web_App.Url);
                    XmlWriterHelper.WriteElement<Guid>(XmlWriter2, "SiteCollectionID", web_App.ID);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "SiteUrl", spweb2.Url);
                    // General properties are written for every request, regardless of ba.
                    // WriteData(SPWeb) returns true even after catching an error, so result is
                    // true here whenever nothing escaped earlier.
                    result = WriteData(spweb2);
                    // Each section runs when ba contains "Full" or one of that section's own keys.
                    // Several sections accept more than one key, so a request may name a section
                    // in either spelling.
                    if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("Features"))
                    {
                        SPFeatureCollection features = spweb2.Features;
                        result = WriteData(features);
                    }
                    // Fields are written one at a time through WriteData(FieldWriter, SPField),
                    // which catches its own exceptions. A failing field is logged and the loop
                    // continues. result is set true once the element is closed, whatever happened
                    // to individual fields.
                    if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("Site Fields") || dauUI.ba.Contains("SiteColumnsInEachSiteCollection"))
                    {
                        XmlWriter2.WriteStartElement("Fields");
                        FieldWriter fieldWriter = new FieldWriter();
                        foreach (SPField field in spweb2.Fields)
                        {
                           WriteData(fieldWriter, field);
                        }
                        XmlWriter2.WriteEndElement();
                        result = true;
                    }
                    if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("List Templates") || dauUI.ba.Contains("ListTemplatesInAllSite"))
                    {

                        // Both collections go under a single CustomListTemplates element: first
                        // the web's ListTemplates, then the site's custom list templates as seen
                        // from currentWeb.
                        SPListTemplateCollection CustomListTemplates;
                        SPListTemplateCollection ListTemplates1 = currentWeb.ListTemplates;
                        CustomListTemplates = currentWeb.Site.GetCustomListTemplates(currentWeb);
                        result = WriteData(ListTemplates1, CustomListTemplates);
                    }
                    if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("Site Templates") || dauUI.ba.Contains("SiteTemplatesInAllSite"))
                    {
                        // Templates are requested for the server's language. If
                        // GetServerLcidAsUInt fails it returns 0, and that 0 is passed on to
                        // GetAvailableWebTemplates.
                        webTemplateLcid = GetServerLcidAsUInt();
                        SPWebTemplateCollection webTemplates = currentWeb.GetAvailableWebTemplates(webTemplateLcid);
                        result = WriteData(webTemplates);

                    }
                    // WriteData(GroupWriter, SPGroup) has no try block. An exception from GetGroup
                    // therefore leaves this loop and reaches OnCollect's catch, and every section
                    // after Groups is skipped for this run.
                    if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("Groups"))
                    {
                        XmlWriter2.WriteStartElement("Groups");
                        GroupWriter groupWriter = new GroupWriter();
                        foreach (SPGroup group in spweb2.Groups)
                        {
                            WriteData(groupWriter, group);
                        }
                        XmlWriter2.WriteEndElement();
                        result = true;
                    }
                    if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("Users"))
                    {
                        SPUserCollection Users = spweb2.Users;
                        result = WriteData(Users);
                    }
                    // The outer test accepts "Site Content Types" or "ContentsTypesAvailable",
                    // while the inner test looks for "SiteContentTypes" without spaces. Example:
                    // ba holding only "Site Content Types" takes the false branch and omits
                    // ColumnReferences. ba holding "ContentsTypesAvailable" takes the true branch
                    // and includes it.
                    if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("Site Content Types") || dauUI.ba.Contains("ContentsTypesAvailable"))
                    {
                        SPContentTypeCollection contentTypes = spweb2.ContentTypes;
                        if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("SiteContentTypes") || dauUI.ba.Contains("ContentsTypesAvailable"))
                        {
                            result = WriteData(contentTypes, true);
                        }
                        else
                        {
                            result = WriteData(contentTypes, false);
                        }
                    }
                    // The groups and users passed in are used only when currentWeb has unique role
                    // assignments. The bool that OnCollectSitePermission returns is not stored in
                    // result.
                    if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("PermissionConfigured") || dauUI.ba.Contains("Site Permissions"))
                    {
                        SPGroupCollection groups = spweb2.Groups;
                        SPUserCollection users = spweb2.Users;
                        OnCollectSitePermission(groups, users);
                    }
                    // Each workflow instance in spweb2.Workflows becomes a Workflow element
                    // together with its tasks.
                    if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("Workflows") || dauUI.ba.Contains("WorkflowsConfigured"))
                    {
                        SPWorkflowCollection workflows = spweb2.Workflows;
                        result = WriteData(workflows);
                    }
                    // Permission levels of the web are written under WebPermissionLevels, one
                    // Level per role definition.
                    if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("Permission Levels"))
                    {
                        SPRoleDefinitionCollection roleDefinitions = spweb2.RoleDefinitions;
                        result = WriteData(roleDefinitions);
                    }
                    // GetCatalog returns the web part gallery list. When it is null the section
                    // writes nothing, not even an empty WebParts element.
                    if (dauUI.ba.Contains("Full") || dauUI.ba.Contains("Site Web Parts") || dauUI.ba.Contains("WebPartsInAllSite"))
                    {
                        SPList webPartCatalog = spweb2.GetCatalog(SPListTemplateType.WebPartCatalog);
                        if (webPartCatalog != null)
                        {
                            SPListItemCollection SPListItemsPartCatalog = webPartCatalog.Items;

                            XmlWriter2.WriteStartElement("WebParts");
                            foreach (SPListItem item in SPListItemsPartCatalog)
                            {
                                // Only gallery files whose names end with .dwp or .webpart are
                                // reported. EndsWith here is case sensitive, so a file named
                                // Chart.WEBPART is skipped.
                                if (item.File.Name.EndsWith(".dwp") || item.File.Name.EndsWith(".webpart"))
                                {
                                    // WriteData(SPListItem) catches its own errors and closes its
                                    // WebPart element in finally, so one unreadable item does not
                                    // stop the gallery loop.
                                    WriteData(item);
                                }
                            }
                            XmlWriter2.WriteEndElement();

                        }
                    }
                    // Ends the Web element opened after Scope. The writer is then flushed and
                    // closed in finally.
                    XmlWriter2.WriteEndElement();
                }
            }
            catch (Exception ex)
            {
                // Any exception that escapes a section is recorded twice: once in the report
                // through WriteDataCollectionException under "Web", and once in the error log.
                // result keeps the value of the last section that finished, so a run can return
                // true even though a later section failed.
                WriteDataCollectionException(new string[]{"Web",
		ex.Message});
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "OnCollect", new string[]{
		ex.Message});
            }
            finally
            {
                // Cleanup runs on success and on failure alike. After Close the writer cannot take
                // more output. MessageLog.MessageStream is set back to position 0, so whatever
                // reads it next starts at the beginning of the report.
                if (web_App != null)
                {
                    web_App.Dispose();
                }
                if (currentWeb != null)
                {
                    currentWeb.Dispose();
                }
                XmlWriter2.Flush();
                XmlWriter2.Close();
                MessageLog.MessageStream.Position = 0L;
            }
            return result;
        }

        private bool GetWeb(SPWebCollection WebsColl)
        {
            bool result = false;
            try
            {
                foreach (SPWeb spweb in WebsColl)
                {
                    dauUI.bc = spweb.ID;
                    WebDataCollector collector = new WebDataCollector(dauUI);
                    result = collector.CollectData();
                    if (spweb.Webs.Count > 0)
                    {
                        result = GetWeb(spweb.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteDataCollectionException(new string[] { "SubSites",
                ex.Message});
                ErrorLogger.GetLogManager().WriteEntry("SiteCollectionBaseDataCollector", "GetWeb", new[]{
                ex.Message});
            }
            return result;
        }

        /// <summary>
        /// Writes a SitePermissions element for currentWeb. A web with unique role assignments gets
        /// one SitePermission per matching group and user. An inheriting web gets either a single
        /// Inherited record or the root web's groups and users, depending on dauUI.bi and dauUI.bj.
        /// Returns true only when nothing threw, and SitePermissions is closed in finally either
        /// way.
        /// </summary>
        public bool OnCollectSitePermission(SPGroupCollection groups, SPUserCollection users)
        {
            bool flag = false;
            try
            {
                this.XmlWriter2.WriteStartElement("SitePermissions");
                // HasUniqueRoleAssignments is read from currentWeb, not from the collections
                // passed in, so the branch depends on the web opened in OnCollect.
                if (this.currentWeb.HasUniqueRoleAssignments)
                {
                    WritePermissionsForDatabase(groups, users);
                }
                else
                {
                    // Truth table: bi true writes the Inherited record. bi false with bj
                    // "Get-SnapshotWeb" or "Get-SiteCollection" takes the else branch and writes
                    // the root web's entries. bi false with any other bj writes the Inherited
                    // record again.
                    if (!(this.dauUI.bi == false && (this.dauUI.bj == "Get-SnapshotWeb" || this.dauUI.bj == "Get-SiteCollection")))
                    {
                        this.XmlWriter2.WriteStartElement("SitePermission");
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "WebURL", this.currentWeb.Url);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "WebTitle", this.currentWeb.Title);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Type", "Inherited");
                        // For an inheriting web, FirstUniqueAncestorWeb is the web whose role
                        // assignments apply, so its URL shows where the effective permissions are
                        // defined.
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "UniqueAncestor", this.currentWeb.FirstUniqueAncestorWeb.Url);
                        this.XmlWriter2.WriteEndElement();
                    }
                    else
                    {
                        // The root web's groups and users are passed in, but
                        // WritePermissionsForDatabase still matches them against
                        // currentWeb.RoleAssignments.
                        this.rootWeb = this.web_App.RootWeb;
                        WritePermissionsForDatabase(rootWeb.Groups, rootWeb.Users);
                    }
                }
                
                flag = true;
            }
            catch (Exception ex)
            {
                // Logged under "SitePermission". Any SitePermission elements written before the
                // exception stay in the output.
                WriteDataCollectionException(new string[]{
		"SitePermission",
		ex.Message});
                ErrorLogger.GetLogManager().WriteEntry("WebdataCollector", "OnCollect Site Permission", new string[]{
		ex.Message});
            }
            finally
            {
                this.XmlWriter2.WriteEndElement();
            }
            return flag;
        }

        /// <summary>
        /// Emits SitePermission records in two passes, groups first and then users, each checked
        /// against every role assignment on currentWeb. A group is matched by name and a user by
        /// ID, so the work grows with members times assignments. A member with no assignment on
        /// this web produces no record.
        /// </summary>
        private void WritePermissionsForDatabase(SPGroupCollection groups, SPUserCollection users)
        {
            // Fixed account type for the group pass. The user pass replaces it for each user with
            // GetAccountType's result.
            string accountType = "SharePoint Group";
            SPGroup group;
            SPRoleDefinitionBindingCollection _roleAssginmentCollection = new SPRoleDefinitionBindingCollection();
            foreach (SPGroup obj2 in groups)
            {
                group = obj2;
                // The inner loop reads currentWeb.RoleAssignments again for every group, so all
                // assignments are scanned once per group.
                foreach (SPRoleAssignment assignment in this.currentWeb.RoleAssignments)
                {
                    // Groups are compared with the assignment's member by Name, using an exact,
                    // case-sensitive string comparison.
                    if (group.Name == assignment.Member.Name)
                    {
                        _roleAssginmentCollection = assignment.RoleDefinitionBindings;
                        string pername = string.Empty;
                        foreach (SPRoleDefinition definition in _roleAssginmentCollection)
                        {
                            
                            // Role names are concatenated with no separator: the bindings Full
                            // Control and Design give "Full ControlDesign" as the Name element.
                            pername += definition.Name;
                        }
                        this.XmlWriter2.WriteStartElement("SitePermission");
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "WebURL", this.currentWeb.Url);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "WebTitle", this.currentWeb.Title);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Type", "Unique");
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "UniqueAncestor", "");
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Name", pername);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "AccountType", accountType);
                        // The record nests a Group element after the shared WebURL, WebTitle,
                        // Type, UniqueAncestor, Name and AccountType fields. In every record this
                        // method writes, Type is Unique and UniqueAncestor is empty.
                        this.XmlWriter2.WriteStartElement("Group");
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Name", group.Name);
                        XmlWriterHelper.WriteElement<int>(this.XmlWriter2, "ID", group.ID);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Description", group.Description);
                        XmlWriterHelper.WriteElement<SPMember>(this.XmlWriter2, "Owner", group.Owner);
                        this.XmlWriter2.WriteEndElement();
                        this.XmlWriter2.WriteEndElement();
                    }
                }
            }
            List<string> adGroupMembers = new List<string>();
            SPRoleAssignmentCollection _wRoleAssginmentCollection;
            foreach (SPUser user in users)
            {
                // The member list is cleared before each user, so GetAccountType starts empty. It
                // returns "AD group" or "User", or an empty string if it throws before assigning;
                // that value becomes the AccountType element.
                adGroupMembers.Clear();
                accountType = this.GetAccountType(user, adGroupMembers);
                _wRoleAssginmentCollection = currentWeb.RoleAssignments;
                foreach (SPRoleAssignment _wRoleAssginment in _wRoleAssginmentCollection)
                {
                    // Users match assignments by numeric ID, not by name as groups do.
                    if (user.ID == _wRoleAssginment.Member.ID)
                    {
                        _roleAssginmentCollection = _wRoleAssginment.RoleDefinitionBindings;
                        string tempUserName = string.Empty;
                        foreach (SPRoleDefinition definition in _roleAssginmentCollection)
                        {
                            // Here each name gets a trailing comma: Read and Edit give
                            // "Read,Edit,", unlike the unseparated group text above.
                            tempUserName = tempUserName + definition.Name + ",";
                        }
                        this.XmlWriter2.WriteStartElement("SitePermission");
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "WebURL", this.currentWeb.Url);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "WebTitle", this.currentWeb.Title);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Type", "Unique");
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "UniqueAncestor", "");
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Name", tempUserName);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "AccountType", accountType);
                        this.XmlWriter2.WriteStartElement("User");
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Name", user.Name);
                        XmlWriterHelper.WriteElement<int>(this.XmlWriter2, "ID", user.ID);
                        this.XmlWriter2.WriteEndElement();
                        this.XmlWriter2.WriteEndElement();
                    }
                }

            }
        }

        private bool WriteData(SPGroupCollection groups, SPUserCollection users)
        {
            bool result = false;
            string accountType = "SharePoint group";
            SPRoleAssignmentCollection spRoleAssignmentCollection;
            SPRoleDefinitionBindingCollection _roleAssginmentCollection = new SPRoleDefinitionBindingCollection();
            try
            {
                this.XmlWriter2.WriteStartElement("RoleDefinitions");
                foreach (SPGroup group in groups)
                {

                    SPUserCollection memberCollection = group.Users;
                    if (memberCollection != null && memberCollection.Count != 0)
                    {
                        foreach (SPUser user in memberCollection)
                        {
                            spRoleAssignmentCollection = this.currentWeb.RoleAssignments;
                            foreach (SPRoleAssignment _wRoleAssginment in spRoleAssignmentCollection)
                            {
                                if (group.ID == _wRoleAssginment.Member.ID)
                                {
                                    _roleAssginmentCollection = _wRoleAssginment.RoleDefinitionBindings;
                                    foreach (SPRoleDefinition _roleAssginmentDefinition in _roleAssginmentCollection)
                                    {
                                        result = WriteData(_roleAssginmentDefinition, user, group, false, "", "SharePoint Group");
                                    }
                                }
                            }

                        }
                        continue;
                    }
                    spRoleAssignmentCollection = this.currentWeb.RoleAssignments;
                    foreach (SPRoleAssignment _aRoleAssginment in spRoleAssignmentCollection)
                    {
                        if (group.ID == _aRoleAssginment.Member.ID)
                        {
                            _roleAssginmentCollection = _aRoleAssginment.RoleDefinitionBindings;
                            foreach (SPRoleDefinition _roleAssginmentDefinition in _roleAssginmentCollection)
                            {
                                result = WriteData(_roleAssginmentDefinition, null, group, false, "", "SharePoint Group");
                            }
                        }
                    }
                }
                List<string> adGroupMembers = new List<string>();
                SPRoleAssignmentCollection _wRoleAssginmentCollection;
                foreach (SPUser user in users)
                {
                    adGroupMembers.Clear();
                    accountType = this.GetAccountType(user, adGroupMembers);
                    if (adGroupMembers.Count == 0)
                    {
                        _wRoleAssginmentCollection = currentWeb.RoleAssignments;
                        foreach (SPRoleAssignment _wRoleAssginment in _wRoleAssginmentCollection)
                        {
                            if (user.ID == _wRoleAssginment.Member.ID)
                            {
                                _roleAssginmentCollection = _wRoleAssginment.RoleDefinitionBindings;
                                foreach (SPRoleDefinition _roleAssginmentDefinition in _roleAssginmentCollection)
                                {
                                    result = WriteData(_roleAssginmentDefinition, user, null, true, "", accountType);
                                }
                            }
                        }

                        _wRoleAssginmentCollection = null;
                        continue;
                    }
                    foreach (string member in adGroupMembers)
                    {
                        _wRoleAssginmentCollection = currentWeb.RoleAssignments;
                        foreach (SPRoleAssignment _wRoleAssginment in _wRoleAssginmentCollection)
                        {
                            if (user.ID == _wRoleAssginment.Member.ID)
                            {
                                _roleAssginmentCollection = _wRoleAssginment.RoleDefinitionBindings;
                                foreach (SPRoleDefinition _roleAssginmentDefinition in _roleAssginmentCollection)
                                {
                                    result = WriteData(_roleAssginmentDefinition, user, null, true, member.ToString(), accountType);
                                }
                            }
                        }
                    }
                }




            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogManager().WriteEntry("WebdataCollector", "OnCollect Site Permission", new string[]{
		ex.Message});
            }
            finally
            {
                this.XmlWriter2.WriteEndElement();
            }
            return result;
        }

        /// <summary>
        /// Writes a Users element with one User per entry. Each user has its own try and a finally
        /// that closes User. A failure records a "Users" entry, logs it and leaves a partial User
        /// element before the loop continues. Returns true even when users failed.
        /// </summary>
        private bool WriteData(SPUserCollection users)
        {
            try
            {
                XmlWriter2.WriteStartElement("Users");
                foreach (SPUser produser in users)
                {
                    try
                    {
                        // User opens before any property is read. If ID or Name throws, the
                        // finally still closes it, leaving a User element with whatever children
                        // were already written.
                        XmlWriter2.WriteStartElement("User");
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "ID", produser.ID);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", produser.Name);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "BrowseUserInformation", produser.AllowBrowseUserInfo);
                        List<string> adminGroupMembers = new List<string>();
                        // The names of the groups the user belongs to are joined with commas and
                        // no trailing comma: Owners and Members give "Owners,Members". A user in
                        // no groups gets an empty element.
                        foreach (SPGroup group in produser.Groups)
                        {
                            adminGroupMembers.Add(group.Name);
                        }
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "ParticipatedGroups", String.Join(",", adminGroupMembers.ToArray()));
                        adminGroupMembers = null;
                        // Domain groups added directly to the web are reported as DomainGroup;
                        // every other entry is reported as User.
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "AccountType", produser.IsDomainGroup ? "DomainGroup" : "User");
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsSiteAdmin", produser.IsSiteAdmin);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "LoginName", produser.LoginName);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Email", produser.Email);
                    }
                    catch (Exception ex)
                    {
                        WriteDataCollectionException(new string[] { "Users",
                        ex.Message});
                        ErrorLogger.GetLogManager().WriteEntry("SiteCollectionDataCollector", "Collecting CustomWebTemplates", new []{
                        ex.Message});

                    }
                    finally
                    {
                        XmlWriter2.WriteEndElement();
                    }

                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogManager().WriteEntry("SiteCollectionDataCollector", "Enumerating CustomWebTemplates", new string[] { ex.Message });
            }
            finally
            {
                XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Produces Workflows with one Workflow per instance. Each holds the association name and
        /// description, initiator, created and modified times, history and task lists, lock state
        /// and internal state, plus a WorkFlowTasks block when the instance has tasks. Returns true
        /// regardless of failures.
        /// </summary>
        private bool WriteData(SPWorkflowCollection workflows)
        {
            try
            {
                XmlWriter2.WriteStartElement("Workflows");
                // Each instance has its own try, so a failure on one instance is logged and the
                // next one is still written.
                foreach (SPWorkflow workflow in workflows)
                {
                    try
                    {
                        // The Workflow element opens before tasks are fetched. A failure here is
                        // logged, and the finally ends the Workflow element.
                        XmlWriter2.WriteStartElement("Workflow");
                        SPWorkflowTaskCollection tasks = workflow.Tasks;
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "WorkflowName", workflow.ParentAssociation.Name);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Description", workflow.ParentAssociation.Description);
                        XmlWriterHelper.WriteElement<SPUser>(XmlWriter2, "Initiator", workflow.AuthorUser);
                        // StartedOn and LastRun come from the instance's Created and Modified
                        // values with no time-zone conversion, unlike the web part dates, which go
                        // through the web's regional time zone.
                        XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "StartedOn", workflow.Created);
                        XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "LastRun", workflow.Modified);
                        XmlWriterHelper.WriteElement<SPList>(XmlWriter2, "HistoryList", workflow.HistoryList);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "LockedState", workflow.IsLocked ? "Locked" : "UnLocked");
                        XmlWriterHelper.WriteElement<SPList>(XmlWriter2, "TaskList", workflow.TaskList);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "WorkflowStatus", workflow.InternalState.ToString());
                        // The WorkFlowTasks wrapper is written only when at least one task exists,
                        // so a reader must treat its absence as zero tasks.
                        if (tasks.Count > 0)
                        {
                            XmlWriter2.WriteStartElement("WorkFlowTasks");
                            foreach (SPWorkflowTask task in tasks)
                            {
                                XmlWriter2.WriteStartElement("WorkFlowTask");
                                // Task fields are read by position, not by name. A null value at
                                // any of these positions is written as an empty string.
                                XmlWriterHelper.WriteElement<string>(XmlWriter2, "TaskTitle", Convert.ToString(task[1]));
                                XmlWriterHelper.WriteElement<string>(XmlWriter2, "TaskAssignedTo", Convert.ToString(task[7]));
                                XmlWriterHelper.WriteElement<string>(XmlWriter2, "DueDate", Convert.ToString(task[11]));
                                XmlWriterHelper.WriteElement<string>(XmlWriter2, "TaskStatus", Convert.ToString(task[5]));
                                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Outcome", Convert.ToString(task[15]));
                                XmlWriter2.WriteEndElement();
                            }
                            XmlWriter2.WriteEndElement();
                        }

                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetLogManager().WriteEntry("SiteCollectionDataCollector", "Collecting CustomWebTemplates", new string[] { ex.Message });
                    }
                    finally
                    {
                        XmlWriter2.WriteEndElement();
                    }
                }

            }
            catch (Exception ex)
            {
                // Failures while enumerating the collection itself are recorded under
                // SiteWorkflows. The per-instance catch only writes to the error log.
                WriteDataCollectionException(new string[] { "SiteWorkflows",
                ex.Message});
                ErrorLogger.GetLogManager().WriteEntry("SiteCollectionDataCollector", "Enumerating CustomWebTemplates", new string[] { ex.Message });
            }
            finally
            {
                XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes SiteWebTemplates with one SiteWebTemplate per available template. _webtemplate is
        /// assigned before any element, so the three template properties read the current template.
        /// Each template has its own try and finally, and enumeration failures are only logged.
        /// Returns true.
        /// </summary>
        private bool WriteData(SPWebTemplateCollection webTemplates)
        {
            try
            {
                this.XmlWriter2.WriteStartElement("SiteWebTemplates");
                foreach (SPWebTemplate template in webTemplates)
                {
                    try
                    {
                        _webtemplate = template;
                        this.XmlWriter2.WriteStartElement("SiteWebTemplate");
                        XmlWriterHelper.WriteElement<bool>(this.XmlWriter2, "AllowGlobalFeaturesAssociation", template.AllowGlobalFeatureAssociations);
                        // Read through the property rather than from template directly. The value
                        // is right only because _webtemplate was just set to template.
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "CompatibilityLevel", CompatibilityLevelWebTemplate);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Description", template.Description);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "DisplayCategory", template.DisplayCategory);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "FileterCategory", template.DisplayCategory);
                        XmlWriterHelper.WriteElement<int>(this.XmlWriter2, "ID", template.ID);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "ImageUrl", template.ImageUrl);
                        XmlWriterHelper.WriteElement<bool>(this.XmlWriter2, "IsCustomTemplate", template.IsCustomTemplate);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "IsFarmWideTemplate", IsFarmWideTemplate);
                        XmlWriterHelper.WriteElement<bool>(this.XmlWriter2, "IsHidden", template.IsHidden);
                        XmlWriterHelper.WriteElement<bool>(this.XmlWriter2, "IsRootWebonly", template.IsRootWebOnly);
                        XmlWriterHelper.WriteElement<bool>(this.XmlWriter2, "IssubwebOnly", template.IsSubWebOnly);
                        XmlWriterHelper.WriteElement<uint>(this.XmlWriter2, "LCID", template.Lcid);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Name", template.Name);
                        XmlWriterHelper.WriteElement<bool>(this.XmlWriter2, "SupportsMultipleUI", template.SupportsMultilingualUI);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Title", template.Title);
                        // Empty when the template has no licensing ID, because the getter maps
                        // null to an empty string.
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "UserLicensingId", UserLicensingId);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "VisibilityFeatureDependencyId", template.VisibilityFeatureDependencyId.ToString());

                    }
                    catch (Exception ex)
                    {
                        // Per-template failures are recorded under WebTemplates and logged. The
                        // finally still closes SiteWebTemplate, so the start and end calls stay
                        // paired.
                        WriteDataCollectionException(new string[]{
            "WebTemplates",
            ex.Message});
                        ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Collecting WebTemplates", new string[]{
                        ex.Message});
                    }
                    finally
                    {
                        this.XmlWriter2.WriteEndElement();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Enumerating WebTemplates", new string[]{
                        ex.Message});

            }
            finally
            {
                this.XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes one WebPart element describing the gallery file behind item. The checkout group
        /// and the lock group each emit the same four element names in both branches, with empty
        /// strings when nobody holds the file, so WebPart elements share one shape. Any exception
        /// stops the element early, and finally closes it.
        /// </summary>
        private bool WriteData(SPListItem item)
        {
            bool result = false;
            try
            {
                SPFile file = item.File;
                XmlWriter2.WriteStartElement("WebPart");
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "ParentFolder", file.ParentFolder.ToString());
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "WebPartTitle", file.Title);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "WebPartName", file.Name);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "CharSetName", file.CharSetName);
                if (file.CheckedOutByUser != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "CheckedOutByUser", file.CheckedOutByUser.Name);
                    // Checkout, lock and file times are converted from UTC to the web's regional
                    // time zone before they are written, so they read as that web's local times.
                    XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "CheckedOutDate", currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(file.CheckedOutDate));
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "CheckInComment", file.CheckInComment);
                    XmlWriterHelper.WriteElement<SPFile.SPCheckOutType>(XmlWriter2, "CheckOutType", file.CheckOutType);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "CheckedOutByUser", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "CheckedOutDate", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "CheckInComment", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "CheckOutType", "");
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "CustomizedPageStatus", file.CustomizedPageStatus.ToString());
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "DocumentLibrary", file.DocumentLibrary.Title);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "EffectiveAuditMask", file.EffectiveAuditMask.ToString());
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "EffectiveRawPermissions", file.EffectiveRawPermissions.ToString());
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Generator", file.Generator);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "IconUrl", file.IconUrl);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "InDocumentLibrary", file.InDocumentLibrary);
                XmlWriterHelper.WriteElement<long>(XmlWriter2, "Length", file.Length);
                XmlWriterHelper.WriteElement<SPFileLevel>(XmlWriter2, "Level", file.Level);
                if (file.LockedByUser != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "LockedByUser", file.LockedByUser.Name);
                    XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "LockedDate", currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(file.LockedDate));
                    XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "LockExpires", currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(file.LockExpires));
                    XmlWriterHelper.WriteElement<SPFile.SPLockType>(XmlWriter2, "LockType", file.LockType);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "LockedByUser", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "LockedDate", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "LockExpires", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "LockType", "");
                }
                XmlWriterHelper.WriteElement<int>(XmlWriter2, "MajorVersion", file.MajorVersion);
                XmlWriterHelper.WriteElement<int>(XmlWriter2, "MinorVersion", file.MinorVersion);
                // If ModifiedBy is null, the NullReferenceException ends this WebPart here and is
                // recorded under WebParts.
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "ModifiedBy", file.ModifiedBy.Name);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "RequiresCheckout", file.RequiresCheckout);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "ServerRelativeUrl", file.ServerRelativeUrl);
                XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "TimeCreated", currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeCreated));
                XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "TimeLastModified", currentWeb.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeLastModified));
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Web", file.Web.Title);
                string WebPartType = "";
                // Classification is by type-name prefix, made case-insensitive through ToUpper.
                // "Microsoft.SharePoint.WebPartPages.ContentEditorWebPart" becomes Out of box, and
                // "Custom.Parts.Chart" becomes Custom. A null WebPartTypeName throws
                // NullReferenceException and ends this WebPart early.
                if (item["WebPartTypeName"].ToString().ToUpper().StartsWith("MICROSOFT"))
                {
                    WebPartType = "Out of box";
                }
                else
                {
                    WebPartType = "Custom";
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "WebPartType", WebPartType);
                // Created By holds a lookup value such as "12;#Site Owner". Keeping the text after
                // the last # gives "Site Owner". With no #, LastIndexOf returns -1 and the whole
                // string is kept.
                string author = item["Created By"].ToString();
                author = author.Substring(author.LastIndexOf("#") + 1);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Author", author);
                // Size in KB, rounded to two places by Math.Round's default to-even rule. 3000
                // bytes gives 2.9296875, rounded to 2.93 and written "2.93"; 5120 bytes gives
                // exactly 5 and is written "5". The rounded number's text serves as the format
                // string, so string.Format returns it unchanged before Double.Parse.
                String sizeInKB = Convert.ToString(Double.Parse(string.Format(Math.Round(System.Convert.ToDouble(file.Length) / 1024, 2).ToString(), "#.00")));
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "SizeinKB", sizeInKB==null?"":sizeInKB);

            }
            catch (Exception ex)
            {
                WriteDataCollectionException(new string[]{
		"WebParts",
		ex.Message});
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "WebParts", new string[]{
		ex.Message});
            }
            finally
            {
                XmlWriter2.WriteEndElement();
            }
            return result;
        }

        /// <summary>
        /// Writes the general web properties straight into the open Web element. Collections become
        /// counts or comma lists, and null objects become empty elements. Alerts, Modules,
        /// RequestAccessEmail and SiteAdministrators have their own try, so their exception text
        /// becomes the element value. Any other exception jumps to the catch and skips every later
        /// element, and the method still returns true.
        /// </summary>
        private bool WriteData(SPWeb myweb)
        {
            // Sets the shared field first, so the pass-through properties such as AppDatabaseName
            // describe myweb.
            currentWeb = myweb;
            try
            {
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "JobId", dauUI.bb);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "ID", myweb.ID.ToString());
                try
                {
                    // Reading Alerts can throw for this web. The catch then writes the exception
                    // message as the Alerts value, so the element is still present and the later
                    // properties are still written.
                    if (myweb.Alerts != null)
                    {
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "Alerts", myweb.Alerts.Count);
                    }
                    else
                    {
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Alerts", "");
                    }
                }
                catch (Exception ex)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Alerts", ex.Message);
                }
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowAutomaticASPXPageIndexing", myweb.AllowAutomaticASPXPageIndexing);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowDesignerForCurrentUser", myweb.AllowDesignerForCurrentUser);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowMasterPageEditingForCurrentUser", myweb.AllowMasterPageEditingForCurrentUser);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowRevertFromTemplateForCurrentUser", myweb.AllowRevertFromTemplateForCurrentUser);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowRssFeeds", myweb.AllowRssFeeds);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowUnsafeUpdates", myweb.AllowUnsafeUpdates);
                // Pattern used throughout this method: a non-null collection is written as its
                // count and a null one as an empty element, so the same element name exists either
                // way.
                if (myweb.AllRolesForCurrentUser != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "AllRolesForCurrentUser", myweb.AllRolesForCurrentUser.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "AllRolesForCurrentUser", "");
                }
                if (myweb.AllUsers != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "AllUsers", myweb.AllUsers.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "AllUsers", "");
                }
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllWebTemplatesAllowed", myweb.AllWebTemplatesAllowed);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "AlternateCssUrl", myweb.AlternateCssUrl);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "AlternateHeader", myweb.AlternateHeader);
                // Enum values go through Convert.ToString and are written as their names. A flags
                // value with several members becomes a comma-separated list of names.
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "AnonymousPermMask64", Convert.ToString(myweb.AnonymousPermMask64));
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "AnonymousState", Convert.ToString(myweb.AnonymousState));
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "AppDatabaseName", AppDatabaseName);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "AppDatabaseServerReferenceId", Convert.ToString(AppDatabaseServerReferenceId));
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "AppDatabaseTargetApplicationId", AppDatabaseTargetApplicationId);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "AppInstanceId", Convert.ToString(AppInstanceId));

                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ASPXPageIndexed", myweb.ASPXPageIndexed);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "ASPXPageIndexMode", Convert.ToString(myweb.ASPXPageIndexMode));
                if (myweb.AssociatedGroups != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "AssociatedGroups", myweb.AssociatedGroups.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "AssociatedGroups", "");
                }
                if (myweb.AssociatedMemberGroup != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "AssociatedMemberGroup", myweb.AssociatedMemberGroup.Name);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "AssociatedMemberGroup", "");
                }
                if (myweb.AssociatedOwnerGroup != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "AssociatedOwnerGroup", myweb.AssociatedOwnerGroup.Name);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "AssociatedOwnerGroup", "");
                }
                if (myweb.AssociatedVisitorGroup != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "AssociatedVisitorGroup", myweb.AssociatedVisitorGroup.Name);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "AssociatedVisitorGroup", "");
                }
                if (myweb.Audit != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Audit", Convert.ToString(myweb.Audit.AuditFlags));
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Audit", "");
                }
                if (myweb.Author != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Author", myweb.Author.Name);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Author", "");
                }
                if (myweb.AvailableFields != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "AvailableFields", myweb.AvailableFields.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "AvailableFields", "");
                }
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "CacheAllSchema", myweb.CacheAllSchema);
                // ClientFormWebData is a dictionary, and LINQ Count() gives its number of entries.
                if (ClientFormWebData != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "ClientFormWebDataCount", ClientFormWebData.Count());
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "ClientFormWebDataCount", "");
                }
                XmlWriterHelper.WriteElement<short>(XmlWriter2, "ClientTag", myweb.ClientTag);
                XmlWriterHelper.WriteElement<short>(XmlWriter2, "Configuration", myweb.Configuration);
                XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "Created", myweb.Created);
                XmlWriterHelper.WriteElement<int>(XmlWriter2, "CurrencyLocaleID", myweb.CurrencyLocaleID);
                // Only the change token's ScopeId is written, not the full token.
                if (myweb.CurrentChangeToken != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "CurrentChangeToken", Convert.ToString(myweb.CurrentChangeToken.ScopeId));
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "CurrentChangeToken", "");
                }
                if (myweb.CurrentUser != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "CurrentUser", myweb.CurrentUser.Name);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "CurrentUser", "");
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "CustomJavaScriptFileUrl", myweb.CustomJavaScriptFileUrl);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "CustomMasterUrl", myweb.CustomMasterUrl);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "CustomUploadPage", myweb.CustomUploadPage);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Description", myweb.Description);
                if (myweb.DescriptionResource != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "DescriptionResource", myweb.DescriptionResource.Name);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "DescriptionResource", "");
                }
                if (myweb.DocTemplates != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "DocTemplates", myweb.DocTemplates.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "DocTemplates", "");
                }
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "DocumentLibraryCalloutOfficeWebAppPreviewersDisabled", DocumentLibraryCalloutOfficeWebAppPreviewersDisabled);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "EffectivePresenceEnabled", myweb.EffectivePresenceEnabled);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "EnableMinimalDownload", EnableMinimalDownload);
                if (myweb.EventReceivers != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "EventReceivers", myweb.EventReceivers.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "EventReceivers", "");
                }
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ExcludeFromOfflineClient", myweb.ExcludeFromOfflineClient);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "ExecuteUrl", myweb.ExecuteUrl);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Exists", myweb.Exists);
                if (FeatureDefinitions != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "FeatureDefinitions", FeatureDefinitions.Count());
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "FeatureDefinitions", "");
                }

                if (myweb.FieldTypeDefinitionCollection != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "FieldTypeDefinitionCollection", myweb.FieldTypeDefinitionCollection.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "FieldTypeDefinitionCollection", "");
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "FileDialogPostProcessorId", myweb.FileDialogPostProcessorId.ToString());
                if (myweb.Fields != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "Files", myweb.Files.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Files", "");
                }
                if (myweb.FirstUniqueAncestorWeb != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "FirstUniqueAncestorWeb", myweb.FirstUniqueAncestorWeb.Url);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "FirstUniqueAncestorWeb", "");
                }
                if (myweb.FirstUniqueRoleDefinitionWeb != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "FirstUniqueRoleDefinitionWeb", myweb.FirstUniqueRoleDefinitionWeb.Url);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "FirstUniqueRoleDefinitionWeb", "");
                }
                if (myweb.Folders != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "Folders", myweb.Folders.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Folders", "");
                }
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "HasUniqueRoleAssignments", myweb.HasUniqueRoleAssignments);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "HasUniqueRoleDefinitions", myweb.HasUniqueRoleDefinitions);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "HideSiteContentsLink", HideSiteContentsLink);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IncludeSupportingFolders", myweb.IncludeSupportingFolders);
                // string.Join uses commas with no trailing separator, so keys a and b give "a,b".
                // A null key set makes Join throw, which ends this block in its catch.
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "IndexedPropertyKeys", string.Join(",", IndexedPropertyKeys));
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsADAccountCreationMode", myweb.IsADAccountCreationMode);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsADEmailEnabled", myweb.IsADEmailEnabled);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsAppWeb", IsAppWeb);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsMultilingual", myweb.IsMultilingual);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsRootWeb", myweb.IsRootWeb);
                XmlWriterHelper.WriteElement<uint>(XmlWriter2, "Language", myweb.Language);
                XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "LastItemModifiedDate", myweb.LastItemModifiedDate);
                if (myweb.Lists != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "Lists", myweb.Lists.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Lists", "");
                }
                if (myweb.ListTemplates != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "ListTemplates", myweb.ListTemplates.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "ListTemplates", "");
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Locale", myweb.Locale.ToString());
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "MasterPageReferenceEnabled", myweb.MasterPageReferenceEnabled);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "MasterUrl", myweb.MasterUrl);
                // Reading Modules may throw, and its message is then written as the value. Unlike
                // the other counts, this count is written as text through ToString.
                try
                {
                    if (myweb.Modules != null)
                    {
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Modules", myweb.Modules.Count.ToString());
                    }
                    else
                    {
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Modules", "");
                    }
                }
                catch (Exception ex)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Modules", ex.Message);
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", myweb.Name);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "NoCrawl", myweb.NoCrawl);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "NonHostHeaderUrl", NonHostHeaderUrl);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "OverwriteTranslationsOnChange", myweb.OverwriteTranslationsOnChange);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "ParentWebId", myweb.ParentWebId.ToString());
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ParserEnabled", myweb.ParserEnabled);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "PortalMember", myweb.PortalMember);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "PortalName", myweb.PortalName);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "PortalSubscriptionUrl", myweb.PortalSubscriptionUrl);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "PortalUrl", myweb.PortalUrl);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "PresenceEnabled", myweb.PresenceEnabled);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Provisioned", myweb.Provisioned);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "QuickLaunchEnabled", myweb.QuickLaunchEnabled);
                if (myweb.RecycleBin != null)
                {
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "ItemsInRecycleBin", myweb.RecycleBin.Count);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "ItemsInRecycleBin", "");
                }
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "RecycleBinEnabled", myweb.RecycleBinEnabled);
                // Calendar type and date format are written as numbers. Installed languages come
                // through the RegionalSettings property, which reads currentWeb, the same web as
                // myweb here. Two languages with display names A and B give "A,B," with a trailing
                // comma.
                if (myweb.RegionalSettings != null)
                {

                    XmlWriterHelper.WriteElement<short>(XmlWriter2, "RegionalSettingsCalendarType", myweb.RegionalSettings.CalendarType);
                    XmlWriterHelper.WriteElement<uint>(XmlWriter2, "RegionalSettingsDateFormat", myweb.RegionalSettings.DateFormat);
                    string languages = String.Empty;
                    foreach (SPLanguage language1 in RegionalSettings)
                    {
                        languages = languages + language1.DisplayName + ",";
                    }
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "RegionalSettingsInstalledLanguages", languages);
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "RegionalSettingsCalendarType", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "RegionalSettingsDateFormat", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "RegionalSettingsInstalledLanguages", "");
                }
                // Reading RequestAccessEmail may throw. Its message is then written as the value,
                // and the remaining properties continue.
                try
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "RequestAccessEmail", myweb.RequestAccessEmail);
                }
                catch (Exception ex)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "RequestAccessEmail", ex.Message);
                }
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "RequestAccessEnabled", myweb.RequestAccessEnabled);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "RequireDynamicCanary", RequireDynamicCanary);
                if (myweb.RootFolder != null)
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "RootFolder", myweb.RootFolder.Name.ToString());
                }
                else
                {
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "RootFolder", "");
                }
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "SaveSiteAsTemplateEnabled", SaveSiteAsTemplateEnabled);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "ServerRelativeUrl", myweb.ServerRelativeUrl);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ShowUrlStructureForCurrentUser", myweb.ShowUrlStructureForCurrentUser);
                XmlWriterHelper.WriteElement<Guid>(XmlWriter2, "Site", myweb.Site.ID);
                // Administrator names are joined with no trailing comma. If enumeration fails
                // midway, the exception message is appended after the names gathered so far, so
                // two admins followed by an error give "A,B,<message>".
                List<string> adminGroupMembers = new List<string>();
                try
                {
                    foreach (SPUser siteambaccount in myweb.SiteAdministrators)
                    {
                        adminGroupMembers.Add(siteambaccount.Name);
                    }
                }
                catch (Exception ex)
                {
                    adminGroupMembers.Add(ex.Message);
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "SiteAdministrators", String.Join(",", adminGroupMembers.ToArray()));
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "SiteClientTag", SiteClientTag);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "SiteLogoDescription", myweb.SiteLogoDescription);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "SiteLogoUrl", myweb.SiteLogoUrl);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "SiteUserInfoList", myweb.SiteUserInfoList.Title);
                XmlWriterHelper.WriteElement<SPUserCollection>(XmlWriter2, "SiteUsers", myweb.SiteUsers);
                XmlWriterHelper.WriteElement<IEnumerable<System.Globalization.CultureInfo>>(XmlWriter2, "SupportedUICultures", myweb.SupportedUICultures);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "SyndicationEnabled", myweb.SyndicationEnabled);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "ThemedCssFolderUrl", myweb.ThemedCssFolderUrl);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Title", myweb.Title);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "TreeViewEnabled", myweb.TreeViewEnabled);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "UICulture", myweb.UICulture.ToString());
                XmlWriterHelper.WriteElement<int>(XmlWriter2, "UIVersion", myweb.UIVersion);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Url", myweb.Url);
                // The loops below build comma lists that end with a trailing comma: actions X and
                // Y give "X,Y,", and an empty collection gives an empty string. An exception while
                // enumerating any of them drops to the catch and skips the remaining elements.
                string UserCustomActions = string.Empty;
                foreach (SPUserCustomAction spUserCustomAction in myweb.UserCustomActions)
                {
                    UserCustomActions = UserCustomActions + spUserCustomAction.Name + ",";
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "UserCustomActions", UserCustomActions);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "UserIsSiteAdmin", myweb.UserIsSiteAdmin);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "UserIsWebAdmin", myweb.UserIsWebAdmin);
                string UserResources = string.Empty;
                foreach (SPUserResource _userResource in myweb.UserResources)
                {
                    UserResources = UserResources + _userResource.Name + ",";
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "UserResources", UserResources);
                string users = string.Empty;
                foreach (SPUser _user in myweb.Users)
                {
                    users = users + _user.Name + ",";
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Users", users);
                string ViewStyles = string.Empty;
                foreach (SPViewStyle _viewStyle in myweb.ViewStyles)
                {
                    ViewStyles = ViewStyles + _viewStyle.Title + ",";
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "ViewStyles", ViewStyles);
                // Webs is written as the number of direct subwebs, as text.
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Webs", myweb.Webs.Count.ToString());
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "WebTemplate", myweb.WebTemplate);
                XmlWriterHelper.WriteElement<int>(XmlWriter2, "WebTemplateId", myweb.WebTemplateId);
                string WorkflowAssociations = string.Empty;
                foreach (SPWorkflowAssociation workflow in myweb.WorkflowAssociations)
                {
                    WorkflowAssociations = WorkflowAssociations + workflow.Name + ",";
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "WorkflowAssociations", WorkflowAssociations);
                String SPWkflowsTemplates = string.Empty;
                // One name per running instance, taken from its parent association, so two
                // instances of the same association repeat the name: "Approval,Approval,".
                foreach (SPWorkflow spWorkflow in myweb.Workflows)
                {
                    SPWkflowsTemplates = SPWkflowsTemplates + spWorkflow.ParentAssociation.Name + ",";
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Workflows", SPWkflowsTemplates);
                string WorkflowTemplates = string.Empty;
                foreach (SPWorkflowTemplate sPWorkflowTemplates in myweb.WorkflowTemplates)
                {
                    WorkflowTemplates = WorkflowTemplates + sPWorkflowTemplates.Name + ",";
                }
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "WorkflowTemplates", WorkflowTemplates);


            }
            catch (Exception ex)
            {
                // Records the failure under "Web" and logs it. Elements written before the failure
                // stay in the Web element; the rest are missing.
                WriteDataCollectionException(new string[]{
		"Web",
		ex.Message});
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Collecting General data", new string[]{
		ex.Message});
            }
            return true;
        }

        /// <summary>
        /// Isolates each field. An exception from fieldWriter.gw is recorded under "WebFields" and
        /// logged, and OnCollect's loop moves on to the next field.
        /// </summary>
        private void WriteData(FieldWriter fieldWriter, SPField field)
        {
            try
            {
                fieldWriter.gw(field, XmlWriter2);
            }
            catch (Exception ex)
            {
                WriteDataCollectionException(new string[]{
                        "WebFields",
                        ex.Message});
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "SiteColumns", new string[]{
                        ex.Message});
            }
        }

        /// <summary>
        /// Unlike the field wrapper, this has no exception handling, so errors propagate to
        /// OnCollect.
        /// </summary>
        private void WriteData(GroupWriter groupWriter, SPGroup group)
        {
            groupWriter.GetGroup(group, XmlWriter2);
        }

        /// <summary>
        /// Writes ContentTypes with one ContentType per entry, recording isContentTypeReport as
        /// "True" or "False" on each. ct is set first, so the JSLink property reads this content
        /// type. A failing property ends that ContentType early and records a "ContentTypes" entry,
        /// and the finally keeps start and end calls paired. Returns true.
        /// </summary>
        private bool WriteData(SPContentTypeCollection ctc,bool isContentTypeReport)
        {
            try
            {
                XmlWriter2.WriteStartElement("ContentTypes");
                foreach (SPContentType contenttype in ctc)
                {
                    try
                    {
                        ct = contenttype;
                        XmlWriter2.WriteStartElement("ContentType");
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "IsContentTypeReport", isContentTypeReport.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Description", contenttype.Description);
                        // If DescriptionResource is null, the NullReferenceException ends this
                        // ContentType here and the catch records it. The same applies to
                        // NameResource, Parent, ParentWeb and ResourceFolder further down.
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "DescriptionResource", contenttype.DescriptionResource.Name);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "DisplayFormTemplateName", contenttype.DisplayFormTemplateName);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "DisplayFormUrl", contenttype.DisplayFormUrl);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "DocumentTemplate", contenttype.DocumentTemplate);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "DocumentTemplateUrl", contenttype.DocumentTemplateUrl);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "EditFormTemplateName", contenttype.EditFormTemplateName);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "EditFormUrl", contenttype.EditFormUrl);
                        // Null collections are written as 0 here, not as empty elements as
                        // WriteData(SPWeb) does.
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "EventReceivers", contenttype.EventReceivers == null ? 0 : contenttype.EventReceivers.Count);
                       XmlWriterHelper.WriteElement<string>(XmlWriter2, "FeatureId", contenttype.FeatureId.ToString());
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "FieldLinksCount", contenttype.FieldLinks == null ? 0 : contenttype.FieldLinks.Count);
                        string SrcReferenceName = "";

                        // Only the report variant lists column references: internal names with a
                        // trailing comma, so Title and Created give "Title,Created,".
                        if (isContentTypeReport)
                        {
                            foreach (SPField field in contenttype.Fields)
                            {
                                SrcReferenceName += field.InternalName + ",";
                             }
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "ColumnReferences", SrcReferenceName);
                        }

                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Group", contenttype.Group);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Hidden", contenttype.Hidden);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Id", contenttype.Id.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "JSLink", JSLink);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "MobileDisplayFormUrl", contenttype.MobileDisplayFormUrl);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "MobileEditFormUrl", contenttype.MobileEditFormUrl);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "MobileNewFormUrl", contenttype.MobileNewFormUrl);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", contenttype.Name);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "NameResource", contenttype.NameResource.Name);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "NewDocumentControl", contenttype.NewDocumentControl);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "NewFormTemplateName", contenttype.NewFormTemplateName);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "NewFormUrl", contenttype.NewFormUrl);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Parent", contenttype.Parent.Name);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "ParentWeb", contenttype.ParentWeb.Url);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ReadOnly", contenttype.ReadOnly);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "RequireClientRenderingOnNew", contenttype.RequireClientRenderingOnNew);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "ResourceFolder", contenttype.ResourceFolder.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Scope", contenttype.Scope);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Sealed", contenttype.Sealed);
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "Version", contenttype.Version);
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "WorkflowAssociationsCount", contenttype.WorkflowAssociations == null ? 0 : contenttype.WorkflowAssociations.Count);

                    }
                    catch (Exception ex)
                    {
                        WriteDataCollectionException(new string[]{
		"ContentTypes",
		ex.Message});
                        ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Collecting ContentType data", new string[]{
		ex.Message});
                    }
                    finally
                    {
                        XmlWriter2.WriteEndElement();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Enumarating ContentType data", new string[]{
		ex.Message});
            }
            finally
            {
                XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes WebPermissionLevels with one Level per role definition, holding ID, name, base
        /// permission flags, description, hidden flag, order and role type. Per-level errors are
        /// recorded under "PermissionLevels" and logged; enumeration errors are only logged.
        /// Returns true.
        /// </summary>
        private bool WriteData(SPRoleDefinitionCollection roleDefinitions)
        {
            try
            {
                XmlWriter2.WriteStartElement("WebPermissionLevels");
                foreach (SPRoleDefinition definition in roleDefinitions)
                {
                    try
                    {
                        XmlWriter2.WriteStartElement("Level");
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "Id", definition.Id);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", definition.Name);
                        XmlWriterHelper.WriteElement<SPBasePermissions>(XmlWriter2, "BasePermissions", definition.BasePermissions);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Description", definition.Description);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Hidden", definition.Hidden);
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "Order", definition.Order);
                        XmlWriterHelper.WriteElement<SPRoleType>(XmlWriter2, "Type", definition.Type);
                    }
                    catch (Exception ex)
                    {
                        WriteDataCollectionException(new string[]{
		"PermissionLevels",
		ex.Message});
                        ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Collecting permission levels", new string[]{
		ex.Message});
                    }
                    finally
                    {
                        XmlWriter2.WriteEndElement();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Enumerating permission levels", new string[]{
		ex.Message});
            }
            finally
            {
                XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes a CustomListTemplates element holding the web's list templates followed by the
        /// site's custom list templates, each as a Listtemplate with the same sixteen fields.
        /// Per-template errors are recorded under WebListTemplates and logged, and enumeration
        /// errors are only logged. Returns true.
        /// </summary>
        private bool WriteData(SPListTemplateCollection listTemplates, SPListTemplateCollection customListTemplates)
        {
            try
            {
                XmlWriter2.WriteStartElement("CustomListTemplates");
                foreach (SPListTemplate listtemplate in listTemplates)
                {
                    try
                    {
                        XmlWriter2.WriteStartElement("Listtemplate");
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowFolderCreation", listtemplate.AllowsFolderCreation);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "BaseType", listtemplate.BaseType.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "CategoryType", listtemplate.CategoryType.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Description", listtemplate.Description);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "DocumentTemplate", listtemplate.DocumentTemplate);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "EditPage", listtemplate.EditPage);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "FeatureID", listtemplate.FeatureId.ToString());
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Hidden", listtemplate.Hidden);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "ImageUrl", listtemplate.ImageUrl);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "InternalName", listtemplate.InternalName);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsCustomTemplate", listtemplate.IsCustomTemplate);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", listtemplate.Name);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "NewPage", listtemplate.NewPage);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "OnQuickLaunch", listtemplate.OnQuickLaunch);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Type", listtemplate.Type.ToString());                        
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Unique", listtemplate.Unique);

                    }
                    catch (Exception ex)
                    {
                        WriteDataCollectionException(new string[]{
		"WebListTemplates",
		ex.Message});
                        ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Collecting CustomListTemplates ", new string[]{
		ex.Message});
                    }
                    finally
                    {
                        XmlWriter2.WriteEndElement();
                    }

                }
                // Second pass, over the custom templates, with the same element layout and error
                // handling as the first pass.
                foreach (SPListTemplate listtemplate in customListTemplates)
                {
                    try
                    {
                        XmlWriter2.WriteStartElement("Listtemplate");
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowFolderCreation", listtemplate.AllowsFolderCreation);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "BaseType", listtemplate.BaseType.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "CategoryType", listtemplate.CategoryType.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Description", listtemplate.Description);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "DocumentTemplate", listtemplate.DocumentTemplate);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "EditPage", listtemplate.EditPage);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "FeatureID", listtemplate.FeatureId.ToString());
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Hidden", listtemplate.Hidden);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "ImageUrl", listtemplate.ImageUrl);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "InternalName", listtemplate.InternalName);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsCustomTemplate", listtemplate.IsCustomTemplate);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", listtemplate.Name);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "NewPage", listtemplate.NewPage);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "OnQuickLaunch", listtemplate.OnQuickLaunch);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Type", listtemplate.Type.ToString());
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Unique", listtemplate.Unique);

                    }
                    catch (Exception ex)
                    {
                        WriteDataCollectionException(new string[]{
		"WebListTemplates",
		ex.Message});
                        ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Collecting CustomListTemplates ", new string[]{
		ex.Message});
                    }
                    finally
                    {
                        XmlWriter2.WriteEndElement();
                    }
                }

            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Enumerating CustomListTemplates ", new string[]{
		ex.Message});
            }
            finally
            {
                XmlWriter2.WriteEndElement();
            }
            return true;
        }

        private bool WriteData(SPRoleDefinition roleDefinition, SPUser user, SPGroup group, bool isUser, string member, string accountType)
        {
            try
            {
                XmlWriter2.WriteStartElement("RoleDefinition");
                XmlWriterHelper.WriteElement<SPBasePermissions>(XmlWriter2, "BasePermissions", roleDefinition.BasePermissions);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Description", roleDefinition.Description);
                XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Hidden", roleDefinition.Hidden);
                XmlWriterHelper.WriteElement<int>(XmlWriter2, "Id", roleDefinition.Id);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", roleDefinition.Name);
                XmlWriterHelper.WriteElement<int>(XmlWriter2, "Order", roleDefinition.Order);
                XmlWriterHelper.WriteElement<SPWeb>(XmlWriter2, "ParentWeb", roleDefinition.ParentWeb);
                XmlWriterHelper.WriteElement<SPRoleType>(XmlWriter2, "Type", roleDefinition.Type);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Xml", roleDefinition.Xml);
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "AccountType", accountType);
                if (!isUser)
                {
                    XmlWriter2.WriteStartElement("Group");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", group.Name);
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "ID", group.ID);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Description", group.Description);
                    XmlWriterHelper.WriteElement<SPMember>(XmlWriter2, "Owner", group.Owner);
                    if (user != null)
                    {
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Member", user.LoginName);
                    }
                    else
                    {
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Member", "");
                    }
                    XmlWriter2.WriteEndElement();
                }
                else
                {
                    XmlWriter2.WriteStartElement("User");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", user.Name);
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "ID", user.ID);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "LoginName", user.LoginName);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Member", member);
                    XmlWriter2.WriteEndElement();
                }

            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Collecting SitePermission", new string[]{
		ex.Message});
            }
            finally
            {
                XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes Features with one Feature per feature activated on the web, reading its details
        /// from the definition. Titles and descriptions use the culture built from GetServerLcid.
        /// If that LCID is not a valid culture, the CultureInfo constructor throws and the outer
        /// catch leaves Features empty. Returns true.
        /// </summary>
        private bool WriteData(SPFeatureCollection features)
        {
            int count = features.Count;
            if (features != null)
            {
                try
                {
                    XmlWriter2.WriteStartElement("Features");
                    CultureInfo cultureInfo = new CultureInfo(GetServerLcid());
                    List<string> _activationDependencies;
                    foreach (SPFeature feature in features)
                    {
                        try
                        {
                            // Feature opens before the definition is read, so the finally closes
                            // it even when reading the definition throws.
                            XmlWriter2.WriteStartElement("Feature");
                            Microsoft.SharePoint.Administration.SPFeatureDefinition definition = feature.Definition;
                            SPFeatureDependencyCollection activationDependencies = definition.ActivationDependencies;
                            XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ActivateOnDefault", definition.ActivateOnDefault);
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "AlwaysForceInstall", definition.AlwaysForceInstall.ToString());
                            XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AutoActivateInCentralAdmin", definition.AutoActivateInCentralAdmin);
                            _activationDependencies = new List<string>();
                            // Each activation dependency is resolved to a display name through the
                            // farm's feature definitions, by ID. An exception there ends this
                            // Feature element with only the elements written so far.
                            foreach (SPFeatureDependency item in activationDependencies)
                            {
                                _activationDependencies.Add(definition.Farm.FeatureDefinitions[item.FeatureId].DisplayName);
                            }
                            // The separator is a line break followed by a comma, so dependencies A
                            // and B give A, then a new line, then ",B".
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "ActivationDependencyFeature", string.Join("\r\n,", _activationDependencies.ToArray()));
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "CompatibilityLevel", definition.CompatibilityLevel.ToString());
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "DefaultResourceFile", definition.DefaultResourceFile);
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "DisplayName", definition.DisplayName);
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "Description", definition.GetDescription(cultureInfo));
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "FolderName", definition.DisplayName);
                            XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Hidden", definition.Hidden);
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "Id", definition.Id.ToString());
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", definition.GetTitle(cultureInfo));
                            // Scope comes from the feature instance, while Status and Version come
                            // from its definition.
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "Scope", feature.FeatureDefinitionScope.ToString());
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "Status", definition.Status.ToString());
                            XmlWriterHelper.WriteElement<string>(XmlWriter2, "Version", definition.Version.Major + "." + definition.Version.Minor);

                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Collecting Features data", new string[]{
					ex.Message});
                        }
                        finally
                        {
                            XmlWriter2.WriteEndElement();
                        }
                    }
                }
                catch (Exception ex)
                {
                    WriteDataCollectionException(new string[]{
		"WebFeatures",
		ex.Message});
                    ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "Enumarating Features", new string[]{
		ex.Message});
                }
                finally
                {
                    XmlWriter2.WriteEndElement();
                }
            }
            return true;
        }

        /// <summary>
        /// Returns the farm's global server language LCID. If reading it throws, the method logs
        /// the error and falls back to the current thread's UI culture LCID. The result feeds the
        /// CultureInfo used for feature titles and descriptions.
        /// </summary>
        internal int GetServerLcid()
        {
            int lcid = 0;
            try
            {
                lcid = (int)SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (Exception Exp)
            {
                lcid = CultureInfo.CurrentUICulture.LCID;
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetSharePointLocaleID", new string[]{
		Exp.Message});
            }
            return lcid;
        }

        /// <summary>
        /// Same lookup as GetServerLcid but with no culture fallback: on failure lcid stays 0 and 0
        /// is returned. Convert.ToUInt32 would throw OverflowException if lcid were negative.
        /// </summary>
        internal uint GetServerLcidAsUInt()
        {
            int lcid = 0;
            try
            {
                lcid = (int)SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (Exception Exp)
            {
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetSharePointLocaleID", new string[]{
        Exp.Message});
            }
            return Convert.ToUInt32(lcid);
        }

        /// <summary>
        /// Returns "AD group" for domain groups and "User" for all other accounts. For a domain
        /// group it also fills memberCollection with the group's directory members, but only when
        /// GlobalCatalogName is not empty.
        /// </summary>
        private string GetAccountType(SPUser user, List<string> memberCollection)
        {
            String accountType = "";
            try
            {
                if (user.IsDomainGroup)
                {
                    accountType = "AD group";
                    string GCName = "";
                    string userName = "";
                    string password = "";

                    // Directory expansion depends on dauUI.GlobalCatalogName. When it is empty the
                    // method returns "AD group" and leaves memberCollection as the caller passed
                    // it.
                    GCName = dauUI.GlobalCatalogName;
                    if (!string.IsNullOrEmpty(GCName))
                    {
                        string sid = null;
                        XmlDocument doc = new XmlDocument();
                        // The user's XML is parsed, and the Sid attribute of its first node is
                        // read. If the attribute is missing, the indexer returns null and .Value
                        // throws. The catch logs that with the user's name, and the account type
                        // already set is still returned.
                        doc.LoadXml(user.Xml);
                        if (doc == null)
                        {
                            ErrorLogger.GetLogManager().WriteEntry("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", new string[0]);
                        }
                        else
                        {
                            sid = doc.FirstChild.Attributes["Sid"].Value.ToString();
                            if (string.IsNullOrEmpty(sid))
                            {
                                // An empty Sid falls back to the second part of the login name
                                // split on |, so "prefix|value" gives "value". A login name with
                                // no | throws IndexOutOfRangeException into the catch.
                                sid = user.LoginName.Split(new char[] { '|' })[1];
                            }
                            GetADGroupMembers(GCName, userName, password, user.Name, sid, ref memberCollection);
                        }
                        doc = null;
                    }

                }
                else
                {
                    accountType = "User";
                }
            }
            catch (Exception ex)
            {
                // On the domain-group path, accountType is assigned before anything that can
                // throw, so a failure there still returns "AD group".
                ErrorLogger.GetLogManager().WriteEntry("SiteReportCategory", "GetAccountType()", new string[]{
		ex.Message + " - " + user.Name});
            }
            return accountType;
        }

        public bool GetServerSettingsfromXML(string xmlFilePath,
                               string sqlServerName,
                               string sqlAuthenticationMode,
                               string sqlUserName,
                               string sqlpassword,
                               string exportPath,
                               string exportFormat,
                               ref string directoryServerName,
                               ref string directoryServerConnectOption,
                               ref string directoryServerUserName,
                               ref string directoryServerPassword)
        {
            bool isReadingSuccess = false;
            try
            {
                isReadingSuccess = true;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetServerSettingsFromXML()", new string[]{
		ex.Message});
            }
            return isReadingSuccess;
        }
        /// <summary>
        /// Finds the group whose objectSid equals sidValue through the global catalog and appends
        /// one entry per member to memberCollection. Paths are built in three steps: the GC RootDSE
        /// for the default naming context, a GC path to that context for a subtree search, then an
        /// LDAP bind per member DN to read its name. Failures are logged and the method returns
        /// normally.
        /// </summary>
        public void GetADGroupMembers(string GCName, string userName, string password, string groupName, string sidValue, ref List<string> memberCollection)
        {

            DirectoryEntry rootDSE = null; ;
            DirectorySearcher directorySearch = null;
            string GCPath = "";
            string nCName = "";
            string[] propertiesToLoad = new String[] { "name", "objectsid", "member" };
            // LDAP filter that matches a group by SID: for a sidValue of X it becomes
            // (&(ObjectClass=group)(objectSid=X)).
            string filterExpression = "(&(ObjectClass=group)(objectSid=" + sidValue + "))";
            string adspath = "";
            GCPath = "GC://" + GCName;
            if (!string.IsNullOrEmpty(GCName))
                GCPath += "/";
            GCPath += "RootDSE";
            try
            {
                rootDSE = new DirectoryEntry(GCPath);
                try
                {
                    nCName = rootDSE.Properties["DefaultNamingContext"].Value.ToString();
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetADGroupMembers()", new[]{"Error in retrieving naming context", ex.Message, GCPath});
                }
                GCPath = "GC://" + GCName;
                if (!string.IsNullOrEmpty(nCName))
                {
                    if (!string.IsNullOrEmpty(GCName))
                        GCPath += "/";
                    GCPath += nCName;
                }
                rootDSE = null;
                try
                {
                    rootDSE = new DirectoryEntry(GCPath);
                    try
                    {
                        // Subtree search from the naming context that loads only name, objectsid
                        // and member for each match.
                        directorySearch = new DirectorySearcher(rootDSE, filterExpression, propertiesToLoad, SearchScope.Subtree);
                        try
                        {
                            // Every result of FindAll is processed. A zero count is logged with
                            // the group name, and memberCollection stays unchanged.
                            SearchResultCollection searchResults = directorySearch.FindAll();
                            if (searchResults.Count >= 1)
                            {
                                foreach (SearchResult searchResult in searchResults)
                                {
                                    // Each value of member is a distinguished name. It is bound
                                    // over LDAP on the same server to read that entry's name.
                                    if (searchResult.Properties["member"].Count >= 1)
                                    {
                                        foreach (var member in searchResult.Properties["member"])
                                        {                                            
                                            adspath = member.ToString();
                                            try
                                            {
                                                rootDSE = null;
                                                GCPath = "LDAP://" + GCName;
                                                if (!string.IsNullOrEmpty(GCName))
                                                    GCPath += "/";
                                                GCPath += adspath;
                                                rootDSE = new DirectoryEntry(GCPath);
                                                try
                                                {
                                                    adspath = rootDSE.Name;
                                                    // Strips the leading CN= from the entry's name: for
                                                    // Name CN=Sales (length 8), Substring(3, 5) gives
                                                    // Sales.
                                                    adspath = adspath.Substring(adspath.IndexOf("CN=") + 3, adspath.Length - 3);
                                                    SecurityIdentifier SIDObject = null;
                                                    Type aType = typeof(NTAccount);
                                                    IdentityReference NTUserName = null;
                                                    try
                                                    {
                                                        // If the stripped name parses as a SID and is an
                                                        // account SID, it is replaced by its NTAccount form
                                                        // DOMAIN\name. A plain name such as Sales fails to
                                                        // parse; the ArgumentException is logged and Sales
                                                        // is kept.
                                                        SIDObject = new SecurityIdentifier(adspath);
                                                        if (SIDObject.IsAccountSid())
                                                        {
                                                            NTUserName = SIDObject.Translate(aType);
                                                            adspath = NTUserName.ToString();
                                                        }
                                                    }
                                                    catch (Exception anyex)
                                                    {
                                                        ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetADGroupMembers()", new[]{"Error in finding name of SID", anyex.Message, adspath});
                                                    }
                                                    aType = null;
                                                    NTUserName = null;
                                                    SIDObject = null;
                                                    rootDSE = null;
                                                }
                                                catch (Exception exNative)
                                                {
                                                    ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetADGroupMembers()", new[]{"Error in find of Native Path  to retrieve member properties", exNative.Message, GCPath});
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetADGroupMembers()", new[]{"Error in find of ads path to retrieve member properties", ex.Message, GCPath});
                                            }
                                            // Runs after all the nested handlers, so an entry is
                                            // added for every member value. The entry is the
                                            // translated account, the stripped name, or the raw
                                            // distinguished name if the bind failed before adspath
                                            // was replaced.
                                            memberCollection.Add(adspath);
                                        }
                                    }
                                    else
                                    {
                                        ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetADGroupMembers()", new[]{"No members found for the given group", groupName});
                                    }
                                }
                            }
                            else
                            {
                                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetADGroupMembers()", new[]{"No matching group found, since search result is zero", groupName});
                            }
                            // The result collection is disposed after the loop to release the
                            // search's resources.
                            searchResults.Dispose();
                            searchResults = null;
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetADGroupMembers()", new[]{"Error in find of ads path to retrieve properties", ex.Message, GCPath});
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetADGroupMembers()", new[]{"Error in search of ads path to retrieve properties", ex.Message, GCPath});
                    }
                    directorySearch = null;
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetADGroupMembers()", new[]{"Error in binding to ads path to retrieve properties", ex.Message, GCPath});
                }
                rootDSE = null;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetADGroupMembers()", new[]{"Error in binding to ads path to retrieve naming context", ex.Message, GCPath});
            }
            rootDSE = null;
        }
        public string GetUserNameinADORNTFormat(int userNameFormat, string userNameinNTFormat)
        {
            string retVal = null;
            try
            {
                String userNameinNTFormat_ = "";
                string[] userNewNameTmpArray = null;
                if (!string.IsNullOrEmpty(userNameinNTFormat))
                {

                    if (userNameFormat == 1)//Transforming  user name in NT format to AD format
                    {
                        userNameinNTFormat_ = userNameinNTFormat;
                        if (userNameinNTFormat.IndexOf("\\") != 0)
                        {
                            userNewNameTmpArray = userNameinNTFormat.Split(new char[] { '\\' });
                            if (userNewNameTmpArray.Length > 1)
                            {
                                userNameinNTFormat_ = "cn=" + userNewNameTmpArray[1] + ",dc=" + userNewNameTmpArray[0] + ",cn=admin";
                            }
                        }
                        else
                        {
                            if (userNameinNTFormat.IndexOf(",cn=admin") == 0)
                            {
                                userNameinNTFormat_ = userNameinNTFormat + ",cn=admin";
                            }
                            else
                            {
                                userNameinNTFormat_ = userNameinNTFormat;
                            }
                        }
                    }
                    else if (userNameFormat == 0)
                    {
                        userNameinNTFormat_ = userNameinNTFormat;
                        if (userNameinNTFormat.IndexOf(",cn=admin") != 0)
                        {
                            userNameinNTFormat = userNameinNTFormat.Replace(",cn=admin", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("cn=", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("dc=", "");
                            userNewNameTmpArray = userNameinNTFormat.Split(new char[] { ',' });
                            userNameinNTFormat_ = userNewNameTmpArray[1] + "\\" + userNewNameTmpArray[0];
                        }
                        else if (userNameinNTFormat.IndexOf(",dc=") != 0)
                        {
                            userNameinNTFormat = userNameinNTFormat.Replace(",cn=admin", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("cn=", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("dc=", "");
                            userNewNameTmpArray = userNameinNTFormat.Split(new char[] { ',' });
                            userNameinNTFormat_ = userNewNameTmpArray[1] + "\\" + userNewNameTmpArray[0];
                        }
                        else
                        {
                            userNameinNTFormat_ = userNameinNTFormat;
                        }
                    }
                }
                retVal = userNameinNTFormat_;
                return retVal;
            }
            catch (Exception)
            {
                ErrorLogger.GetLogManager().WriteEntry("WebDataCollector", "GetUserNameinADORNTFormat()", new string[0]);
            }
            return retVal;
        }
    }
}
