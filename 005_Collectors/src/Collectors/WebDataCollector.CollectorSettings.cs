/*
 * Writes the configuration of one SharePoint web as an XML report. OnCollect looks up the
 * configured user, reopens the site collection under that user's token, opens the web by ID and
 * writes a Data/Web tree through the inherited Writer, picking sections by what
 * Settings.ReportCategories contains. Each section goes to a helper that writes its own wrapper
 * element and, in most helpers, closes it in a finally so nesting survives a failed item. Errors
 * go to AddErrorEntry and the ErrorLogHost log rather than being rethrown. CurrentSite,
 * CurrentWeb, Writer and Settings are shared state, valid only inside OnCollect, whose finally
 * disposes and closes them.
 */
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Globalization;
using System.Linq;
using System.Security.Principal;
using System.Text;
using System.Xml;
using Infrastructure;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Workflow;
namespace Collectors
{
    /// <summary>
    /// Collector for a single web, registered with the base under the fixed name
    /// "WebDataCollector". Its site, web and writer state is set up during one OnCollect call;
    /// CollectSubWebs builds a new instance for each further web instead of reusing this one.
    /// </summary>
    class WebDataCollector : DataCollectorBase
    {
        /// <summary>
        /// This property and the other constant-valued properties down to UserLicensingId return a
        /// fixed empty string, false or default Guid. CollectGeneralData, CollectWebTemplates and
        /// CollectContentTypes write them as element values, so those elements carry the same value
        /// for every web. Of the properties here, only RegionalSettings reads live data.
        /// </summary>
        public string AppDatabaseName
        {
            get {return "";}
        }
        public string AppDatabaseTargetApplicationId
        {
            get { return ""; }
        }
        public Guid AppDatabaseServerReferenceId
        {
            get { return new Guid(); }
        }
        public Guid AppInstanceId
        {
            get { return new Guid(); }
        }
        public string ClientFormWebData
        {
            get { return ""; }
        }
        public bool DocumentLibraryCalloutOfficeWebAppPreviewersDisabled
        {
            get { return default; }
        }
        public bool EnableMinimalDownload
        {
            get { return default; }
        }
        public string FeatureDefinitions
        {
            get { return ""; }
        }
        public bool HideSiteContentsLink
        {
            get { return default; }
        }
        /// <summary>
        /// Returns a one-element array, so the string.Join in CollectGeneralData yields that single
        /// element with no separator.
        /// </summary>
        public string[] IndexedPropertyKeys
        {
            get { return new List<string> { "" }.ToArray(); }
        }
        public bool IsAppWeb
        {
            get {return default;}
        }
        public string NonHostHeaderUrl
        {
            get {return "";}
        }
        /// <summary>
        /// Reads CurrentWeb, so it can only be used while OnCollect has a web open.
        /// CollectGeneralData joins the DisplayName of each language in this collection into
        /// RegionalSettingsInstalledLanguages.
        /// </summary>
        public SPLanguageCollection RegionalSettings
        {
            get
            {
                return this.CurrentWeb.RegionalSettings.InstalledLanguages;
            }
        }
        public bool RequireDynamicCanary
        {
            get {return default;}
        }
        public bool SaveSiteAsTemplateEnabled
        {
            get {return default;}
        }
        public string SiteClientTag
        {
            get {return "";}
        }
        public string JSLink
        {
            get {return "";}
        }
        public string CompatibilityLevelWebTemplate
        {
            get {return "";}
        }
        public string IsFarmWideTemplate
        {
            get {return "";}
        }
        public string UserLicensingId
        {
            get { return ""; }
        }
        /// <summary>
        /// Takes the collector settings and passes the fixed collector name to the base
        /// constructor. No SharePoint object is opened here; that waits for OnCollect.
        /// </summary>
        internal WebDataCollector(CollectorSettings s)
            : base("WebDataCollector", s)
        {
            // Builds the path with backslash separators under the user's Personal folder, e.g. a
            // Personal folder of D:\Docs gives D:\Docs\GenC2\ServerSettings.
            this.CommonAppDataPath = (string.Format("{0}\\{1}\\{2}", new object[]
			{
				System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal),
				"GenC2",
				"ServerSettings"
			}));
            // Settings supplies SiteUrl, UserId, WebId, JobId, ReportName, ReportCategories and
            // the other inputs read by OnCollect and the helpers.
            this.Settings = (s);
            
        }
        /// <summary>
        /// Runs one collection pass. The returned flag is whatever the last section that ran
        /// returned; since CollectGeneralData and most helpers return true, it is false only when
        /// something fails before CollectGeneralData finishes, such as a non-numeric UserId, an
        /// unknown user or a web ID that cannot be opened. The result of OnCollectSitePermission is
        /// not assigned, so it does not affect the flag.
        /// </summary>
        protected override bool OnCollect()
        {
            bool result = false;
            // The outer try exists for its finally; the inner catch takes every exception, so
            // cleanup runs after the error has been recorded.
            try
            {
                try
                {
                    // This first SPSite is opened under the process identity only to look up the
                    // report user by ID; the using disposes it before impersonation starts.
                    using (SPSite sPSite = new SPSite(this.Settings.SiteUrl))
                    {
                        this.CurrentSite = sPSite;
                        using (SPWeb sPWeb = sPSite.OpenWeb())
                        {
                            // Convert.ToInt32 throws on a non-numeric UserId and GetByID throws
                            // when no user has that ID; either goes to the catch below before
                            // anything has been written to the Writer.
                            this.SiteUser = sPWeb.AllUsers.GetByID(Convert.ToInt32(this.Settings.UserId));
                        }
                    }
                    // Reopens the site collection with SiteUser.UserToken so every later read runs
                    // with that user's permissions. CurrentSite now holds this instance, which the
                    // finally disposes.
                    this.CurrentSite = new SPSite(this.Settings.SiteUrl, this.SiteUser.UserToken);
                    // OpenWeb(Guid) opens the web named by Settings.WebId. CurrentWeb is pointed
                    // at it so helpers that read CurrentWeb (permissions, templates, regional
                    // settings) see the same web as the web parameter.
                    using (SPWeb web = this.CurrentSite.OpenWeb(this.Settings.WebId))
                    {
                        this.CurrentWeb = web;
                        // Opens Data and then Web; the header elements identify report, scope,
                        // job, site collection and web, and all section output that follows is
                        // nested inside Web.
                        this.Writer.WriteStartElement("Data");
                        XmlElementWriter.WriteElement(this.Writer, "ReportName", this.Settings.ReportName);
                        XmlElementWriter.WriteElement(this.Writer, "Scope", "Web");
                        this.Writer.WriteStartElement("Web");
                        XmlElementWriter.WriteElement(this.Writer, "JID", this.Settings.JobId);
                        XmlElementWriter.WriteElement(this.Writer, "SiteCollectionUrl", this.CurrentSite.Url);
                        XmlElementWriter.WriteElement(this.Writer, "SiteCollectionID", this.CurrentSite.ID);
                        XmlElementWriter.WriteElement(this.Writer, "SiteUrl", web.Url);
                        SPFeatureDefinitionCollection sPFeatureDefinitionCollection = 
                            this.Settings.FeatureDefinitionCollection;
                        // General properties are written first as flat children of Web and set the
                        // initial flag, which CollectGeneralData makes true.
                        result = this.CollectGeneralData(web);
                        // Each section below runs when its category name or "Full" is among the
                        // requested ReportCategories; several sections accept more than one
                        // spelling of their category.
                        if (this.Settings.ReportCategories.Contains("Full") || this.Settings.ReportCategories.Contains("Features"))
                        {
                            SPFeatureCollection features = 
                                web.Features;
                            result = this.CollectFeatures(features);
                        }
                        // The Fields section is written inline rather than through a wrapper
                        // helper.
                        if (this.Settings.ReportCategories.Contains("Full") || this.Settings.ReportCategories.Contains("Site Fields") || this.Settings.ReportCategories.Contains("SiteColumnsInEachSiteCollection"))
                        {
                            this.Writer.WriteStartElement("Fields");
                            // One FieldExporter is reused for every field; CollectField catches
                            // per-field errors so one bad column does not stop the loop.
                            FieldExporter fieldRenderingBase = new FieldExporter();
                            foreach (SPField current in (SPFieldCollection)web.Fields)
                            {
                                this.CollectField(fieldRenderingBase, current);
                            }
                            this.Writer.WriteEndElement();
                            result = true;
                        }
                        // Built-in list templates come from the web, custom ones from the site
                        // collection's list template gallery for this web; CollectListTemplates
                        // writes both into one wrapper.
                        if (this.Settings.ReportCategories.Contains("Full") || this.Settings.ReportCategories.Contains("List Templates") || this.Settings.ReportCategories.Contains("ListTemplatesInAllSite"))
                        {
                            SPListTemplateCollection listTemplates = this.CurrentWeb.ListTemplates;
                            SPListTemplateCollection customListTemplates = this.CurrentWeb.Site.GetCustomListTemplates(this.CurrentWeb);
                            result = this.CollectListTemplates(listTemplates, customListTemplates);
                        }
                        if (this.Settings.ReportCategories.Contains("Full") || this.Settings.ReportCategories.Contains("Site Templates") || this.Settings.ReportCategories.Contains("SiteTemplatesInAllSite"))
                        {
                            // TemplateLocaleId is the farm's global server language LCID, or 0 if
                            // it cannot be read; GetAvailableWebTemplates returns the templates
                            // offered for that language.
                            this.TemplateLocaleId = this.GetSharePointLocaleIdUnsigned();
                            SPWebTemplateCollection availableWebTemplates =
                                this.CurrentWeb.GetAvailableWebTemplates(this.TemplateLocaleId);
                            result = CollectWebTemplates(availableWebTemplates);
                        }
                        // Groups are written inline through one GroupWriter. CollectGroup has no
                        // error handling, so an exception from any group leaves this loop and
                        // skips every later section, ending in the outer catch.
                        if (this.Settings.ReportCategories.Contains("Full") || this.Settings.ReportCategories.Contains("Groups"))
                        {
                            this.Writer.WriteStartElement("Groups");
                            GroupWriter sPGroup = new GroupWriter();
                            foreach (SPGroup gr in web.Groups)
                            {
                                this.CollectGroup(sPGroup, gr);
                            }
                            this.Writer.WriteEndElement();
                            result = true;
                        }
                        // web.Users holds users given rights on this web directly; the count of
                        // web.AllUsers is written separately in CollectGeneralData.
                        if (this.Settings.ReportCategories.Contains("Full") || this.Settings.ReportCategories.Contains("Users"))
                        {
                            SPUserCollection users = web.Users;
                            result = this.CollectUsers(users);
                        }
                        // The outer test admits "Site Content Types" but the inner test looks for
                        // "SiteContentTypes". With only "Site Content Types" requested, the else
                        // branch runs and isContentTypeReport is false, so ColumnReferences is
                        // left out; "Full" and "ContentsTypesAvailable" pass both tests and give
                        // true.
                        if (this.Settings.ReportCategories.Contains("Full") || this.Settings.ReportCategories.Contains("Site Content Types") || this.Settings.ReportCategories.Contains("ContentsTypesAvailable"))
                        {
                            SPContentTypeCollection contentTypes = web.ContentTypes;
                            if (this.Settings.ReportCategories.Contains("Full") || this.Settings.ReportCategories.Contains("SiteContentTypes") || this.Settings.ReportCategories.Contains("ContentsTypesAvailable"))
                            {
                                result = this.CollectContentTypes(contentTypes, true);
                            }
                            else
                            {
                                result = this.CollectContentTypes(contentTypes, false);
                            }
                        }
                        // Permissions are written from this web's own groups and users; the
                        // boolean OnCollectSitePermission returns is discarded.
                        if (this.Settings.ReportCategories.Contains("Full") || this.Settings.ReportCategories.Contains("PermissionConfigured") || this.Settings.ReportCategories.Contains("Site Permissions"))
                        {
                            SPGroupCollection groups4 = web.Groups;
                            SPUserCollection users2 = web.Users;
                            this.OnCollectSitePermission(groups4, users2);
                        }
                        // Permission levels are the web's role definitions, written without
                        // matching them to any principal.
                        if (this.Settings.ReportCategories.Contains("Full") || this.Settings.ReportCategories.Contains("Permission Levels"))
                        {
                            SPRoleDefinitionCollection roleDefinitions =
                                web.RoleDefinitions;
                            result = CollectPermissionLevels(roleDefinitions);
                        }
                        // Closes the Web element opened with the header; every section above is
                        // nested inside it.
                        this.Writer.WriteEndElement();
                    }
                }
                catch (Exception ex)
                {
                    // Any exception not caught inside a helper ends the pass here: it is recorded
                    // under "Web" and logged, and sections not yet reached are not written.
                    AddErrorEntry(new string[] { "Web", ex.Message });
                    DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "OnCollect", new string[]
                    {
                        ex.Message
                    });
                }
            }
            finally
            {
                // Runs after success or failure. Both SharePoint objects are disposed, then the
                // writer is flushed and closed, so this instance cannot write again.
                if (this.CurrentSite != null)
                {
                    this.CurrentSite.Dispose();
                }
                if (this.CurrentWeb != null)
                {
                    this.CurrentWeb.Dispose();
                }
                this.Writer.Flush();
                this.Writer.Close();
                // Rewinds ResultMessage.MessageStream so whoever reads it starts at the beginning.
                this.ResultMessage.MessageStream.Position = 0L;
            }
            return result;

        }
        /// <summary>
        /// Walks a web collection depth first: for each web it sets Settings.WebId, runs a fresh
        /// collector with the same settings, then recurses into that web's children. With webs A
        /// (child A1) and B the order is A, A1, B, and Settings.WebId ends as B's ID. The flag is
        /// that of the last call; an exception stops the remaining webs at that level and is
        /// recorded as "SubSites".
        /// </summary>
        private bool CollectSubWebs(SPWebCollection spwebs)
        {
            bool result = false;
            try
            {
                foreach (SPWeb sPWeb in spwebs)
                {
                    // WebId must be set before the new collector runs, because its OnCollect opens
                    // the web by Settings.WebId.
                    this.Settings.WebId = sPWeb.ID;
                    // A new instance is needed for each web since OnCollect closes its writer in
                    // its finally.
                    WebDataCollector collector = new WebDataCollector(this.Settings);
                    result = collector.CollectData();
                    if (sPWeb.Webs.Count > 0)
                    {
                        result = this.CollectSubWebs(sPWeb.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                AddErrorEntry(new string[] { "SubSites", ex.Message });
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("SiteCollectionBaseDataCollector", "GetWeb", new string[]
              {
                        ex.Message
              });
            }
            return result;
        }
        /// <summary>
        /// Writes a SitePermissions wrapper, closed in the finally whether or not the body fails. A
        /// web with unique role assignments lists its own matching groups and users; an inheriting
        /// web either writes one Inherited record naming FirstUniqueAncestorWeb or lists the root
        /// web's groups and users. Returns true when the body finishes and false after a recorded
        /// "SitePermission" error.
        /// </summary>
        public bool OnCollectSitePermission(SPGroupCollection groups, SPUserCollection users)
        {

            bool flag = false;
            try
            {
                try
                {
                    this.Writer.WriteStartElement("SitePermissions");
                    if (this.CurrentWeb.HasUniqueRoleAssignments)
                    {
                        this.WriteUniquePermissions(groups, users);
                    }
                    else if (this.Settings.IncludeSubWebs || !(this.Settings.CommandName == "Get-SnapshotWeb") && !(this.Settings.CommandName == "Get-SiteCollection"))
                    {
                        // Reached when the web inherits and IncludeSubWebs || (CommandName is not
                        // Get-SnapshotWeb && not Get-SiteCollection). Example: IncludeSubWebs
                        // false with CommandName "Get-SiteCollection" skips this and falls to the
                        // root-web listing; IncludeSubWebs false with any other command writes
                        // this Inherited record.
                        this.Writer.WriteStartElement("SitePermission");
                        XmlElementWriter.WriteElement(this.Writer, "WebURL", this.CurrentWeb.Url);
                        XmlElementWriter.WriteElement(this.Writer, "WebTitle", this.CurrentWeb.Title);
                        XmlElementWriter.WriteElement(this.Writer, "Type", "Inherited");
                        XmlElementWriter.WriteElement(this.Writer, "UniqueAncestor", this.CurrentWeb.FirstUniqueAncestorWeb.Url);
                        this.Writer.WriteEndElement();
                    }
                    else
                    {
                        // The root web's groups and users are listed, but WriteUniquePermissions
                        // matches them against CurrentWeb.RoleAssignments, so only principals
                        // present in this web's role assignments produce records.
                        this.SiteRootWeb = this.CurrentSite.RootWeb;
                        this.WriteUniquePermissions(this.SiteRootWeb.Groups, this.SiteRootWeb.Users);
                    }
                    flag = true;
                }
                catch (Exception ex)
                {
                    AddErrorEntry(new string[] { "SitePermission", ex.Message });
                    DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebdataCollector", "OnCollect Site Permission", new string[]
                    {
                        ex.Message
                    });
                }
            }
            finally
            {
                this.Writer.WriteEndElement();
            }
            return flag;
        }
        /// <summary>
        /// Writes one SitePermission record for each role assignment of CurrentWeb that matches a
        /// given group by Name or a given user by ID. Each record repeats the web URL and title,
        /// Type Unique and an empty UniqueAncestor. Role assignments are re-read for every group
        /// and user, so the work is (groups + users) × assignments comparisons.
        /// </summary>
        private void WriteUniquePermissions(SPGroupCollection groups, SPUserCollection users)
        {
            SPGroup sPgroup = null;
            SPRoleAssignmentCollection roleAssignments = null;
            SPRoleDefinitionBindingCollection roleDefinitionBindings = new SPRoleDefinitionBindingCollection();
            SPRoleDefinition roleDefinition = new SPRoleDefinition();
            // Every group record carries this fixed account type; user records take theirs from
            // GetAccountType.
            string accountType = "SharePoint Group";
            foreach (SPGroup group in groups)
            {
                sPgroup = group;
                roleAssignments = this.CurrentWeb.RoleAssignments;
                foreach (SPRoleAssignment sPRoleAssignment in roleAssignments)
                {
                    // Groups are matched to assignment members by display name, users below by
                    // numeric ID.
                    if (group.Name == sPRoleAssignment.Member.Name)
                    {
                        roleDefinitionBindings = sPRoleAssignment.RoleDefinitionBindings;
                        // Role definition names are concatenated here without a separator, so
                        // bindings Contribute and Read give "ContributeRead"; the user loop below
                        // adds a comma after each name instead, giving "Contribute,Read,".
                        string permLevels = string.Empty;
                        foreach (SPRoleDefinition roleDefinition3 in roleDefinitionBindings)
                        {
                            permLevels += roleDefinition3.Name;
                        }
                        this.Writer.WriteStartElement("SitePermission");
                        XmlElementWriter.WriteElement(this.Writer, "WebURL", this.CurrentWeb.Url);
                        XmlElementWriter.WriteElement(this.Writer, "WebTitle", this.CurrentWeb.Title);
                        XmlElementWriter.WriteElement(this.Writer, "Type", "Unique");
                        XmlElementWriter.WriteElement(this.Writer, "UniqueAncestor", "");
                        XmlElementWriter.WriteElement(this.Writer, "Name", permLevels);
                        XmlElementWriter.WriteElement(this.Writer, "AccountType", accountType);
                        // The Group child is closed first, then the enclosing SitePermission.
                        this.Writer.WriteStartElement("Group");
                        XmlElementWriter.WriteElement(this.Writer, "Name", sPgroup.Name);
                        XmlElementWriter.WriteElement(this.Writer, "ID", sPgroup.ID);
                        XmlElementWriter.WriteElement(this.Writer, "Description", sPgroup.Description);
                        XmlElementWriter.WriteElement(this.Writer, "Owner", sPgroup.Owner);
                        this.Writer.WriteEndElement();
                        this.Writer.WriteEndElement();
                    }
                }
            }
            // permissionLevels is cleared per user and filled by GetAccountType with AD group
            // member names; this method writes only the returned account type string.
            List<string> permissionLevels = new List<string>();
            foreach (SPUser user in users)
            {
                permissionLevels.Clear();
                accountType = this.GetAccountType(user, permissionLevels);
                roleAssignments = this.CurrentWeb.RoleAssignments;
                foreach (SPRoleAssignment roleAssignemnt in roleAssignments)
                {
                    if (user.ID == roleAssignemnt.Member.ID)
                    {
                        roleDefinitionBindings = roleAssignemnt.RoleDefinitionBindings;
                        string permLevels2 = string.Empty;
                        foreach (SPRoleDefinition roleDefinition3 in roleDefinitionBindings)
                        {
                            permLevels2 = permLevels2 + roleDefinition3.Name + ",";
                        }
                        this.Writer.WriteStartElement("SitePermission");
                        XmlElementWriter.WriteElement(this.Writer, "WebURL", this.CurrentWeb.Url);
                        XmlElementWriter.WriteElement(this.Writer, "WebTitle", this.CurrentWeb.Title);
                        XmlElementWriter.WriteElement(this.Writer, "Type", "Unique");
                        XmlElementWriter.WriteElement(this.Writer, "UniqueAncestor", "");
                        XmlElementWriter.WriteElement(this.Writer, "Name", permLevels2);
                        XmlElementWriter.WriteElement(this.Writer, "AccountType", accountType);
                        this.Writer.WriteStartElement("User");
                        XmlElementWriter.WriteElement(this.Writer, "Name", user.Name);
                        XmlElementWriter.WriteElement(this.Writer, "ID", user.ID);
                        this.Writer.WriteEndElement();
                        this.Writer.WriteEndElement();
                    }
                }
            }
        }
        /// <summary>
        /// Writes a RoleDefinitions element with one entry per combination of principal, member and
        /// bound role. For a group with members each member gets every role bound to the group (4
        /// members × 2 roles = 8 entries); a group with no members gets one entry per role with an
        /// empty Member. Users follow the same pattern with AD group members from GetAccountType:
        /// an AD group with 3 members and 1 role gives 3 entries, a plain user one per role.
        /// </summary>
        private bool CollectRoleDefinitions(SPGroupCollection groups, SPUserCollection users)
        {
            bool result = false;
            SPRoleAssignmentCollection roleAssignments = null;
            SPRoleDefinitionBindingCollection roleDefinitionBindings = new SPRoleDefinitionBindingCollection();
            SPRoleDefinition roleDefinition = new SPRoleDefinition();
            // Overwritten by GetAccountType for each user; the group pass passes its own literal
            // to WriteRoleDefinition.
            string accountType = "SharePoint group";
            try
            {
                this.Writer.WriteStartElement("RoleDefinitions");
                foreach (SPGroup current in groups)
                {
                    // A group whose Users is null or empty skips this block and takes the
                    // memberless path after the continue.
                    SPUserCollection users2 = current.Users;
                    if (users2 != null && users2.Count != 0)
                    {
                        foreach (SPUser current2 in users2)
                        {
                            roleAssignments = this.CurrentWeb.RoleAssignments;
                            foreach (SPRoleAssignment current3 in roleAssignments)
                            {
                                if (current.ID == current3.Member.ID)
                                {
                                    roleDefinitionBindings = current3.RoleDefinitionBindings;
                                    // Bindings are enumerated as object and cast, one
                                    // WriteRoleDefinition call per bound role.
                                    foreach (object obj in roleDefinitionBindings)
                                    {
                                        SPRoleDefinition roleDefinition2 = (SPRoleDefinition)obj;
                                        result = this.WriteRoleDefinition(roleDefinition2, current2, current, false, "", "SharePoint Group");
                                    }
                                }
                            }
                        }
                        // Skips the memberless-group path once every member of this group has been
                        // written.
                        continue;
                    }
                    roleAssignments = this.CurrentWeb.RoleAssignments;
                    foreach (SPRoleAssignment current5 in roleAssignments)
                    {
                        if (current.ID == current5.Member.ID)
                        {
                            roleDefinitionBindings = current5.RoleDefinitionBindings;
                            foreach (object obj2 in roleDefinitionBindings)
                            {
                                SPRoleDefinition roleDefinition3 = (SPRoleDefinition)obj2;
                                result = this.WriteRoleDefinition(roleDefinition3, null, current, false, "", "SharePoint Group");
                            }
                        }
                    }
                }
                // Reused for every user and cleared before each GetAccountType call, so members of
                // one AD group never carry over to the next user.
                List<string> list = new List<string>();
                foreach (SPUser current6 in users)
                {
                    list.Clear();
                    accountType = this.GetAccountType(current6, list);
                    // An empty list means the account is not a domain group or its members were
                    // not resolved (no GlobalCatalogName, or the lookup failed); entries then get
                    // an empty Member.
                    if (list.Count == 0)
                    {
                        roleAssignments = this.CurrentWeb.RoleAssignments;
                        foreach (SPRoleAssignment current7 in roleAssignments)
                        {
                            if (current6.ID == current7.Member.ID)
                            {
                                roleDefinitionBindings = current7.RoleDefinitionBindings;
                                foreach (object obj3 in roleDefinitionBindings)
                                {
                                    SPRoleDefinition roleDefinition4 = (SPRoleDefinition)obj3;
                                    result = this.WriteRoleDefinition(roleDefinition4, current6, null, true, "", accountType);
                                }
                            }
                        }
                    }
                    else
                    {
                        // One pass over the role assignments per resolved member name, each
                        // written as the Member of that user's entries.
                        foreach (string str in list)
                        {
                            roleAssignments = this.CurrentWeb.RoleAssignments;
                            foreach (SPRoleAssignment current8 in roleAssignments)
                            {
                                if (current6.ID == current8.Member.ID)
                                {
                                    roleDefinitionBindings = current8.RoleDefinitionBindings;
                                    foreach (object obj4 in roleDefinitionBindings)
                                    {
                                        SPRoleDefinition roleDefinition5 = (SPRoleDefinition)obj4;
                                        result = this.WriteRoleDefinition(roleDefinition5, current6, null, true, str.ToString(), accountType);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors here are only logged; no AddErrorEntry call is made for this section.
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebdataCollector", "OnCollect Site Permission", new string[]
                {
                        ex.Message
                });
            }
            finally
            {
                this.Writer.WriteEndElement();
            }
            return result;
        }
        /// <summary>
        /// Writes one User element per entry with ID, name, comma-joined group names, account kind,
        /// site-admin flag, login and e-mail. A failure part-way through one user is recorded under
        /// "Users" and that element is still closed, keeping whatever was written before the
        /// failure. Returns true even when enumeration itself fails.
        /// </summary>
        private bool CollectUsers(SPUserCollection users)
        {
            bool result;
            try
            {
                this.Writer.WriteStartElement("Users");
                foreach (SPUser current in users)
                {
                    try
                    {
                        this.Writer.WriteStartElement("User");
                        XmlElementWriter.WriteElement(this.Writer, "ID", current.ID);
                        XmlElementWriter.WriteElement(this.Writer, "Name", current.Name);
                        XmlElementWriter.WriteElement(this.Writer, "BrowseUserInformation", "");
                        // Group names are joined with commas and no trailing separator, e.g.
                        // "Owners,Members".
                        List<string> list = new List<string>();
                        foreach (SPGroup sPGroup in current.Groups)
                        {
                            list.Add(sPGroup.Name);
                        }
                        XmlElementWriter.WriteElement(this.Writer, "ParticipatedGroups", string.Join(",", list.ToArray()));
                        list = null;
                        // IsDomainGroup alone decides DomainGroup or User; unlike GetAccountType,
                        // no directory lookup happens here.
                        XmlElementWriter.WriteElement(this.Writer, "AccountType", (!current.IsDomainGroup) ? "User" : "DomainGroup");
                        XmlElementWriter.WriteElement(this.Writer, "IsSiteAdmin", current.IsSiteAdmin);
                        XmlElementWriter.WriteElement(this.Writer, "LoginName", current.LoginName);
                        XmlElementWriter.WriteElement(this.Writer, "Email", current.Email);
                    }
                    catch (Exception ex)
                    {
                        AddErrorEntry(new string[] { "Users", ex.Message });
                        DiagnosticsHost.ErrorLogHost.GetInstance().LogError("SiteCollectionDataCollector", "Collecting CustomWebTemplates", new string[]
                          {
                        ex.Message
                          });
                    }
                    finally
                    {
                        // Closes the User element even after a failure so the next user is not
                        // nested inside it.
                        this.Writer.WriteEndElement();
                    }
                }
            }
            catch (Exception ex2)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("SiteCollectionDataCollector", "Enumerating CustomWebTemplates", new string[]
                {
                        ex2.Message
                });
            }
            finally
            {
                this.Writer.WriteEndElement();
            }
            result = true;
            return result;
        }
        /// <summary>
        /// Writes a Workflows element with one Workflow per instance in the collection, taking name
        /// and description from its ParentAssociation, plus a WorkFlowTasks child listing each task
        /// when the instance has any. Per-workflow failures are only logged; failure to enumerate
        /// records "SiteWorkflows". Returns true.
        /// </summary>
        private bool CollectWorkflows(SPWorkflowCollection workflows)
        {
            try
            {
                this.Writer.WriteStartElement("Workflows");
                foreach (SPWorkflow current in workflows)
                {
                    try
                    {
                        this.Writer.WriteStartElement("Workflow");
                        // Tasks is read before any field is written; if it throws, the catch runs
                        // and the finally still closes the Workflow element.
                        SPWorkflowTaskCollection tasks = current.Tasks;
                        XmlElementWriter.WriteElement(this.Writer, "WorkflowName", current.ParentAssociation.Name);
                        XmlElementWriter.WriteElement(this.Writer, "Description", current.ParentAssociation.Description);
                        XmlElementWriter.WriteElement(this.Writer, "Initiator", current.AuthorUser);
                        XmlElementWriter.WriteElement(this.Writer, "StartedOn", current.Created);
                        XmlElementWriter.WriteElement(this.Writer, "LastRun", current.Modified);
                        XmlElementWriter.WriteElement(this.Writer, "HistoryList", current.HistoryList);
                        XmlElementWriter.WriteElement(this.Writer, "LockedState", current.IsLocked ? "Locked" : "UnLocked");
                        XmlElementWriter.WriteElement(this.Writer, "TaskList", current.TaskList);
                        XmlElementWriter.WriteElement(this.Writer, "WorkflowStatus", current.InternalState.ToString());
                        // The WorkFlowTasks wrapper is omitted for an instance without tasks, so
                        // readers must treat it as optional.
                        if (tasks.Count > 0)
                        {
                            this.Writer.WriteStartElement("WorkFlowTasks");
                            foreach (object obj in tasks)
                            {
                                SPWorkflowTask sPWorkflowTask = (SPWorkflowTask)obj;
                                this.Writer.WriteStartElement("WorkFlowTask");
                                // Task values are read from the task item by position and passed
                                // through Convert.ToString, which turns a null field value into an
                                // empty string.
                                XmlElementWriter.WriteElement(this.Writer, "TaskTitle", Convert.ToString(sPWorkflowTask[1]));
                                XmlElementWriter.WriteElement(this.Writer, "TaskAssignedTo", Convert.ToString(sPWorkflowTask[7]));
                                XmlElementWriter.WriteElement(this.Writer, "DueDate", Convert.ToString(sPWorkflowTask[11]));
                                XmlElementWriter.WriteElement(this.Writer, "TaskStatus", Convert.ToString(sPWorkflowTask[5]));
                                XmlElementWriter.WriteElement(this.Writer, "Outcome", Convert.ToString(sPWorkflowTask[15]));
                                this.Writer.WriteEndElement();
                            }
                            this.Writer.WriteEndElement();
                        }
                    }
                    catch (Exception ex)
                    {
                        DiagnosticsHost.ErrorLogHost.GetInstance().LogError("SiteCollectionDataCollector", "Collecting CustomWebTemplates", new string[]
                         {
                 ex.Message
                         });
                    }
                    finally
                    {
                        this.Writer.WriteEndElement();
                    }
                }
            }
            catch (Exception ex2)
            {
                // Only an enumeration failure adds an error entry here; per-workflow failures
                // above are logged without one.
                AddErrorEntry(new string[] { "SiteWorkflows", ex2.Message });
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("SiteCollectionDataCollector", "Enumerating CustomWebTemplates", new string[]
                {
                    ex2.Message
                });
            }
            finally
            {
                this.Writer.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Writes one SiteWebTemplate per template in the collection OnCollect obtained for the
        /// chosen language. Several elements come from this class's constant properties or empty
        /// literals rather than the template. Per-template failures go under "WebTemplates"; the
        /// wrapper and each item element are closed in finallys. Returns true.
        /// </summary>
        private bool CollectWebTemplates(SPWebTemplateCollection templates)
        {
            try
            {
                this.Writer.WriteStartElement("SiteWebTemplates");
                foreach (SPWebTemplate sPWebTemplate in templates)
                {
                    try
                    {
                        // CurrentWebTemplate tracks the template currently being written.
                        this.CurrentWebTemplate = sPWebTemplate;
                        this.Writer.WriteStartElement("SiteWebTemplate");
                        XmlElementWriter.WriteElement(this.Writer, "AllowGlobalFeaturesAssociation", sPWebTemplate.AllowGlobalFeatureAssociations);
                        XmlElementWriter.WriteElement(this.Writer, "CompatibilityLevel", this.CompatibilityLevelWebTemplate);
                        XmlElementWriter.WriteElement(this.Writer, "Description", sPWebTemplate.Description);
                        XmlElementWriter.WriteElement(this.Writer, "DisplayCategory", sPWebTemplate.DisplayCategory);
                        // FileterCategory is filled from DisplayCategory, the same source as the
                        // DisplayCategory element above.
                        XmlElementWriter.WriteElement(this.Writer, "FileterCategory", sPWebTemplate.DisplayCategory);
                        XmlElementWriter.WriteElement(this.Writer, "ID", sPWebTemplate.ID);
                        XmlElementWriter.WriteElement(this.Writer, "ImageUrl", sPWebTemplate.ImageUrl);
                        XmlElementWriter.WriteElement(this.Writer, "IsCustomTemplate", sPWebTemplate.IsCustomTemplate);
                        XmlElementWriter.WriteElement(this.Writer, "IsFarmWideTemplate", this.IsFarmWideTemplate);
                        XmlElementWriter.WriteElement(this.Writer, "IsHidden", sPWebTemplate.IsHidden);
                        XmlElementWriter.WriteElement(this.Writer, "IsRootWebonly", sPWebTemplate.IsRootWebOnly);
                        XmlElementWriter.WriteElement(this.Writer, "IssubwebOnly", sPWebTemplate.IsSubWebOnly);
                        XmlElementWriter.WriteElement(this.Writer, "LCID", sPWebTemplate.Lcid);
                        XmlElementWriter.WriteElement(this.Writer, "Name", sPWebTemplate.Name);
                        XmlElementWriter.WriteElement(this.Writer, "SupportsMultipleUI", "");
                        XmlElementWriter.WriteElement(this.Writer, "Title", sPWebTemplate.Title);
                        XmlElementWriter.WriteElement(this.Writer, "UserLicensingId", this.UserLicensingId);
                        // VisibilityFeatureDependencyId is a Guid written in its standard string
                        // form.
                        XmlElementWriter.WriteElement(this.Writer, "VisibilityFeatureDependencyId", sPWebTemplate.VisibilityFeatureDependencyId.ToString());
                    }
                    catch (Exception ex)
                    {
                        AddErrorEntry(new string[] { "WebTemplates", ex.Message });
                        DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Collecting WebTemplates", new string[]
                        {
                                ex.Message
                        });
                    }
                    finally
                    {
                        this.Writer.WriteEndElement();
                    }
                }
            }
            catch (Exception ex2)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Enumerating WebTemplates", new string[]
                {
                        ex2.Message
                });
            }
            finally
            {
                this.Writer.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Writes one WebPart element describing item.File and two of the item's fields. Any
        /// failure, including a missing WebPartTypeName or Created By field, is recorded under
        /// "WebParts", and the element is closed in the finally with the values written so far.
        /// </summary>
        private bool CollectWebPart(SPListItem item)
        {
            bool result = false;
            try
            {
                SPFile file = item.File;
                this.Writer.WriteStartElement("WebPart");
                // ParentFolder is written through SPFolder.ToString rather than a URL property.
                XmlElementWriter.WriteElement(this.Writer, "ParentFolder", file.ParentFolder.ToString());
                XmlElementWriter.WriteElement(this.Writer, "WebPartTitle", file.Title);
                XmlElementWriter.WriteElement(this.Writer, "WebPartName", file.Name);
                XmlElementWriter.WriteElement(this.Writer, "CharSetName", file.CharSetName);
                XmlElementWriter.WriteElement(this.Writer, "CheckedOutByUser", "");
                XmlElementWriter.WriteElement(this.Writer, "CheckedOutDate", "");
                XmlElementWriter.WriteElement(this.Writer, "CheckInComment", "");
                XmlElementWriter.WriteElement(this.Writer, "CheckOutType", "");
                XmlElementWriter.WriteElement(this.Writer, "CustomizedPageStatus", file.CustomizedPageStatus.ToString());
                XmlElementWriter.WriteElement(this.Writer, "DocumentLibrary", "");
                XmlElementWriter.WriteElement(this.Writer, "EffectiveAuditMask", "");
                XmlElementWriter.WriteElement(this.Writer, "EffectiveRawPermissions", "");
                XmlElementWriter.WriteElement(this.Writer, "Generator", file.Generator);
                XmlElementWriter.WriteElement(this.Writer, "IconUrl", file.IconUrl);
                XmlElementWriter.WriteElement(this.Writer, "InDocumentLibrary", file.InDocumentLibrary);
                XmlElementWriter.WriteElement(this.Writer, "Length", file.Length);
                XmlElementWriter.WriteElement(this.Writer, "Level", file.Level);
                XmlElementWriter.WriteElement(this.Writer, "LockedByUser", "");
                XmlElementWriter.WriteElement(this.Writer, "LockedDate", "");
                XmlElementWriter.WriteElement(this.Writer, "LockExpires", "");
                XmlElementWriter.WriteElement(this.Writer, "LockType", "");
                XmlElementWriter.WriteElement(this.Writer, "MajorVersion", file.MajorVersion);
                XmlElementWriter.WriteElement(this.Writer, "MinorVersion", file.MinorVersion);
                XmlElementWriter.WriteElement(this.Writer, "ModifiedBy", file.ModifiedBy.Name);
                XmlElementWriter.WriteElement(this.Writer, "RequiresCheckout", "");
                XmlElementWriter.WriteElement(this.Writer, "ServerRelativeUrl", file.ServerRelativeUrl);
                // SPFile times are UTC; UTCToLocalTime on the web's regional time zone converts
                // them to that web's local time.
                XmlElementWriter.WriteElement(this.Writer, "TimeCreated", this.CurrentWeb.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeCreated));
                XmlElementWriter.WriteElement(this.Writer, "TimeLastModified", this.CurrentWeb.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeLastModified));
                XmlElementWriter.WriteElement(this.Writer, "Web", "");
                string value = "";
                // A type name whose upper-case form starts with MICROSOFT counts as Out of box,
                // e.g. "Microsoft.SharePoint.WebPartPages.ContentEditorWebPart"; any other prefix
                // counts as Custom. A null field value throws and ends this item in the catch.
                if (item["WebPartTypeName"].ToString().ToUpper().StartsWith("MICROSOFT"))
                {
                    value = "Out of box";
                }
                else
                {
                    value = "Custom";
                }
                XmlElementWriter.WriteElement(this.Writer, "WebPartType", value);
                string text = item["Created By"].ToString();
                // Keeps the text after the last '#', so a lookup value such as "12;#Some Name"
                // becomes "Some Name"; a value with no '#' gives LastIndexOf -1 and is kept whole.
                text = text.Substring(text.LastIndexOf("#") + 1);
                XmlElementWriter.WriteElement(this.Writer, "Author", text);
                // Size in KB rounded to two decimals: 1536 bytes gives 1.5 and 5000 gives 4.88.
                // The rounded number itself is the format string and has no placeholder, so "#.00"
                // adds no padding; parsing and printing again leaves 1.5 as "1.5", not "1.50".
                string text2 = string.Format(System.Math.Round(Convert.ToDouble(file.Length) / 1024.0, 2).ToString(), "#.00");
                text2 = (Convert.ToDouble(double.Parse(text2))).ToString();
                XmlElementWriter.WriteElement(this.Writer, "SizeinKB", text2);
            }
            catch (Exception ex)
            {
                AddErrorEntry(new string[] { "WebParts", ex.Message });
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "WebParts", new string[]
                {
                        ex.Message
                });
            }
            finally
            {
                this.Writer.WriteEndElement();
            }
            return result;
        }
        /// <summary>
        /// Writes the web's general properties as flat elements directly under Web.
        /// Collection-valued properties become counts, with an empty element when the property is
        /// null. Alerts, Modules, RequestAccessEmail and SiteAdministrators each have their own try
        /// and write the exception message as the value, so one unreadable property does not end
        /// the section. Any other exception stops the remaining properties and is recorded as
        /// "Web"; the method still returns true.
        /// </summary>
        private bool CollectGeneralData(SPWeb web)
        {
            // The RegionalSettings property read further down depends on CurrentWeb being this
            // web.
            this.CurrentWeb = web;
            try

            {
                    XmlElementWriter.WriteElement(this.Writer, "JobId", this.Settings.JobId);
                    XmlElementWriter.WriteElement(this.Writer, "ID", web.ID.ToString());
                // Alerts gets its own try so an exception while reading it becomes the element's
                // text instead of ending the section.
                try

                {
                    if (web.Alerts != null)
                    {
                        XmlElementWriter.WriteElement(this.Writer, "Alerts", web.Alerts.Count);
                    }
                    else
                    {
                        XmlElementWriter.WriteElement(this.Writer, "Alerts", "");
                    }
                }
                catch (Exception ex)
                {
                    XmlElementWriter.WriteElement(this.Writer, "Alerts", ex.Message);
                }
                XmlElementWriter.WriteElement(this.Writer, "AllowAutomaticASPXPageIndexing", web.AllowAutomaticASPXPageIndexing);
                XmlElementWriter.WriteElement(this.Writer, "AllowDesignerForCurrentUser", "");
                XmlElementWriter.WriteElement(this.Writer, "AllowMasterPageEditingForCurrentUser", "");
                XmlElementWriter.WriteElement(this.Writer, "AllowRevertFromTemplateForCurrentUser", "");
                XmlElementWriter.WriteElement(this.Writer, "AllowRssFeeds", web.AllowRssFeeds);
                XmlElementWriter.WriteElement(this.Writer, "AllowUnsafeUpdates", web.AllowUnsafeUpdates);
                // Only the number of role definitions the current user holds is written, not their
                // names.
                if (web.AllRolesForCurrentUser != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "AllRolesForCurrentUser", web.AllRolesForCurrentUser.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "AllRolesForCurrentUser", "");
                }
                if (web.AllUsers != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "AllUsers", web.AllUsers.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "AllUsers", "");
                }
                XmlElementWriter.WriteElement(this.Writer, "AllWebTemplatesAllowed", web.AllWebTemplatesAllowed);
                XmlElementWriter.WriteElement(this.Writer, "AlternateCssUrl", web.AlternateCssUrl);
                XmlElementWriter.WriteElement(this.Writer, "AlternateHeader", web.AlternateHeader);
                // Convert.ToString renders the anonymous permission mask and anonymous state enums
                // as their enum text.
                XmlElementWriter.WriteElement(this.Writer, "AnonymousPermMask64", Convert.ToString(web.AnonymousPermMask64));
                XmlElementWriter.WriteElement(this.Writer, "AnonymousState", Convert.ToString(web.AnonymousState));
                XmlElementWriter.WriteElement(this.Writer, "AppDatabaseName", this.AppDatabaseName);
                XmlElementWriter.WriteElement(this.Writer, "AppDatabaseServerReferenceId", Convert.ToString(this.AppDatabaseServerReferenceId));
                XmlElementWriter.WriteElement(this.Writer, "AppDatabaseTargetApplicationId", this.AppDatabaseTargetApplicationId);
                XmlElementWriter.WriteElement(this.Writer, "AppInstanceId", Convert.ToString(this.AppInstanceId));
                XmlElementWriter.WriteElement(this.Writer, "ASPXPageIndexed", web.ASPXPageIndexed);
                XmlElementWriter.WriteElement(this.Writer, "ASPXPageIndexMode", Convert.ToString(web.ASPXPageIndexMode));
                if (web.AssociatedGroups != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "AssociatedGroups", web.AssociatedGroups.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "AssociatedGroups", "");
                }
                if (web.AssociatedMemberGroup != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "AssociatedMemberGroup", web.AssociatedMemberGroup.Name);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "AssociatedMemberGroup", "");
                }
                if (web.AssociatedOwnerGroup != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "AssociatedOwnerGroup", web.AssociatedOwnerGroup.Name);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "AssociatedOwnerGroup", "");
                }
                if (web.AssociatedVisitorGroup != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "AssociatedVisitorGroup", web.AssociatedVisitorGroup.Name);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "AssociatedVisitorGroup", "");
                }
                if (web.Audit != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "Audit", Convert.ToString(web.Audit.AuditFlags));
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "Audit", "");
                }
                if (web.Author != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "Author", web.Author.Name);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "Author", "");
                }
                if (web.AvailableFields != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "AvailableFields", web.AvailableFields.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "AvailableFields", "");
                }
                XmlElementWriter.WriteElement(this.Writer, "CacheAllSchema", web.CacheAllSchema);
                // ClientFormWebData is a string, so Count<char>() counts its characters through
                // LINQ.
                if (this.ClientFormWebData != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "ClientFormWebDataCount", this.ClientFormWebData.Count<char>());
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "ClientFormWebDataCount", "");
                }
                XmlElementWriter.WriteElement(this.Writer, "ClientTag", "");
                XmlElementWriter.WriteElement(this.Writer, "Configuration", web.Configuration);
                XmlElementWriter.WriteElement(this.Writer, "Created", web.Created);
                XmlElementWriter.WriteElement(this.Writer, "CurrencyLocaleID", web.CurrencyLocaleID);
                if (web.CurrentChangeToken != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "CurrentChangeToken", Convert.ToString(web.CurrentChangeToken.ScopeId));
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "CurrentChangeToken", "");
                }
                if (web.CurrentUser != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "CurrentUser", web.CurrentUser.Name);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "CurrentUser", "");
                }
                XmlElementWriter.WriteElement(this.Writer, "CustomJavaScriptFileUrl", "");
                XmlElementWriter.WriteElement(this.Writer, "CustomMasterUrl", web.CustomMasterUrl);
                XmlElementWriter.WriteElement(this.Writer, "CustomUploadPage", "");
                XmlElementWriter.WriteElement(this.Writer, "Description", web.Description);
                XmlElementWriter.WriteElement(this.Writer, "DescriptionResource", "");
                if (web.DocTemplates != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "DocTemplates", web.DocTemplates.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "DocTemplates", "");
                }
                XmlElementWriter.WriteElement(this.Writer, "DocumentLibraryCalloutOfficeWebAppPreviewersDisabled", this.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled);
                XmlElementWriter.WriteElement(this.Writer, "EffectivePresenceEnabled", web.EffectivePresenceEnabled);
                XmlElementWriter.WriteElement(this.Writer, "EnableMinimalDownload", this.EnableMinimalDownload);
                if (web.EventReceivers != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "EventReceivers", web.EventReceivers.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "EventReceivers", "");
                }
                XmlElementWriter.WriteElement(this.Writer, "ExcludeFromOfflineClient", "");
                XmlElementWriter.WriteElement(this.Writer, "ExecuteUrl", web.ExecuteUrl);
                XmlElementWriter.WriteElement(this.Writer, "Exists", web.Exists);
                if (this.FeatureDefinitions != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "FeatureDefinitions", this.FeatureDefinitions.Count<char>());
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "FeatureDefinitions", "");
                }
                if (web.FieldTypeDefinitionCollection != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "FieldTypeDefinitionCollection", web.FieldTypeDefinitionCollection.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "FieldTypeDefinitionCollection", "");
                }
                XmlElementWriter.WriteElement(this.Writer, "FileDialogPostProcessorId", "");
                if (web.Fields != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "Files", web.Files.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "Files", "");
                }
                if (web.FirstUniqueAncestorWeb != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "FirstUniqueAncestorWeb", web.FirstUniqueAncestorWeb.Url);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "FirstUniqueAncestorWeb", "");
                }
                if (web.FirstUniqueRoleDefinitionWeb != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "FirstUniqueRoleDefinitionWeb", web.FirstUniqueRoleDefinitionWeb.Url);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "FirstUniqueRoleDefinitionWeb", "");
                }
                if (web.Folders != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "Folders", web.Folders.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "Folders", "");
                }
                XmlElementWriter.WriteElement(this.Writer, "HasUniqueRoleAssignments", web.HasUniqueRoleAssignments);
                XmlElementWriter.WriteElement(this.Writer, "HasUniqueRoleDefinitions", web.HasUniqueRoleDefinitions);
                XmlElementWriter.WriteElement(this.Writer, "HideSiteContentsLink", this.HideSiteContentsLink);
                XmlElementWriter.WriteElement(this.Writer, "IncludeSupportingFolders", web.IncludeSupportingFolders);
                XmlElementWriter.WriteElement(this.Writer, "IndexedPropertyKeys", string.Join(",", this.IndexedPropertyKeys));
                XmlElementWriter.WriteElement(this.Writer, "IsADAccountCreationMode", web.IsADAccountCreationMode);
                XmlElementWriter.WriteElement(this.Writer, "IsADEmailEnabled", web.IsADEmailEnabled);
                XmlElementWriter.WriteElement(this.Writer, "IsAppWeb", this.IsAppWeb);
                XmlElementWriter.WriteElement(this.Writer, "IsMultilingual", "");
                XmlElementWriter.WriteElement(this.Writer, "IsRootWeb", web.IsRootWeb);
                XmlElementWriter.WriteElement(this.Writer, "Language", web.Language);
                XmlElementWriter.WriteElement(this.Writer, "LastItemModifiedDate", web.LastItemModifiedDate);
                if (web.Lists != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "Lists", web.Lists.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "Lists", "");
                }
                if (web.ListTemplates != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "ListTemplates", web.ListTemplates.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "ListTemplates", "");
                }
                // Locale is a CultureInfo; ToString gives its culture name, e.g. "en-US".
                XmlElementWriter.WriteElement(this.Writer, "Locale", web.Locale.ToString());
                XmlElementWriter.WriteElement(this.Writer, "MasterPageReferenceEnabled", "");
                XmlElementWriter.WriteElement(this.Writer, "MasterUrl", web.MasterUrl);
                // Modules gets its own try; an exception becomes the element value and the section
                // continues.
                try
                {
                    if (web.Modules != null)
                    {
                        XmlElementWriter.WriteElement(this.Writer, "Modules", web.Modules.Count.ToString());
                    }
                    else
                    {
                        XmlElementWriter.WriteElement(this.Writer, "Modules", "");
                    }
                }
                catch (Exception ex2)
                {
                    XmlElementWriter.WriteElement(this.Writer, "Modules", ex2.Message);
                }
                XmlElementWriter.WriteElement(this.Writer, "Name", web.Name);
                XmlElementWriter.WriteElement(this.Writer, "NoCrawl", web.NoCrawl);
                XmlElementWriter.WriteElement(this.Writer, "NonHostHeaderUrl", this.NonHostHeaderUrl);
                XmlElementWriter.WriteElement(this.Writer, "OverwriteTranslationsOnChange", "");
                XmlElementWriter.WriteElement(this.Writer, "ParentWebId", web.ParentWebId.ToString());
                XmlElementWriter.WriteElement(this.Writer, "ParserEnabled", web.ParserEnabled);
                XmlElementWriter.WriteElement(this.Writer, "PortalMember", web.PortalMember);
                XmlElementWriter.WriteElement(this.Writer, "PortalName", web.PortalName);
                XmlElementWriter.WriteElement(this.Writer, "PortalSubscriptionUrl", web.PortalSubscriptionUrl);
                XmlElementWriter.WriteElement(this.Writer, "PortalUrl", web.PortalUrl);
                XmlElementWriter.WriteElement(this.Writer, "PresenceEnabled", web.PresenceEnabled);
                XmlElementWriter.WriteElement(this.Writer, "Provisioned", web.Provisioned);
                XmlElementWriter.WriteElement(this.Writer, "QuickLaunchEnabled", web.QuickLaunchEnabled);
                if (web.RecycleBin != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "ItemsInRecycleBin", web.RecycleBin.Count);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "ItemsInRecycleBin", "");
                }
                XmlElementWriter.WriteElement(this.Writer, "RecycleBinEnabled", "");
                // All three regional elements are written in both branches, empty when
                // RegionalSettings is null, so the element set stays the same.
                if (web.RegionalSettings != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "RegionalSettingsCalendarType", web.RegionalSettings.CalendarType.ToString());
                    XmlElementWriter.WriteElement(this.Writer, "RegionalSettingsDateFormat", web.RegionalSettings.DateFormat.ToString());
                    string text = string.Empty;
                    // Each language name is followed by a comma, so two languages give
                    // "English,French," with a trailing comma and none give an empty value.
                    foreach (SPLanguage sPLanguage in this.RegionalSettings)
                    {
                        text = text + sPLanguage.DisplayName + ",";
                    }
                    XmlElementWriter.WriteElement(this.Writer, "RegionalSettingsInstalledLanguages", text);
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "RegionalSettingsCalendarType", "");
                    XmlElementWriter.WriteElement(this.Writer, "RegionalSettingsDateFormat", "");
                    XmlElementWriter.WriteElement(this.Writer, "RegionalSettingsInstalledLanguages", "");
                }
                // RequestAccessEmail gets its own try; an exception text replaces the address.
                try
                {
                    XmlElementWriter.WriteElement(this.Writer, "RequestAccessEmail", web.RequestAccessEmail);
                }
                catch (Exception ex3)
                {
                    XmlElementWriter.WriteElement(this.Writer, "RequestAccessEmail", ex3.Message);
                }
                XmlElementWriter.WriteElement(this.Writer, "RequestAccessEnabled", web.RequestAccessEnabled);
                XmlElementWriter.WriteElement(this.Writer, "RequireDynamicCanary", this.RequireDynamicCanary);
                if (web.RootFolder != null)
                {
                    XmlElementWriter.WriteElement(this.Writer, "RootFolder", web.RootFolder.Name.ToString());
                }
                else
                {
                    XmlElementWriter.WriteElement(this.Writer, "RootFolder", "");
                }
                XmlElementWriter.WriteElement(this.Writer, "SaveSiteAsTemplateEnabled", this.SaveSiteAsTemplateEnabled);
                XmlElementWriter.WriteElement(this.Writer, "ServerRelativeUrl", web.ServerRelativeUrl);
                XmlElementWriter.WriteElement(this.Writer, "ShowUrlStructureForCurrentUser", "");
                XmlElementWriter.WriteElement(this.Writer, "Site", web.Site.ID);
                // If enumerating SiteAdministrators fails part-way, the exception message is
                // appended after the names read so far, so the element can mix names and error
                // text.
                List<string> list = new List<string>();
                try
                {
                    foreach (SPUser sPUser in web.SiteAdministrators)
                    {
                        list.Add(sPUser.Name);
                    }
                }
                catch (Exception ex4)
                {
                    list.Add(ex4.Message);
                }
                XmlElementWriter.WriteElement(this.Writer, "SiteAdministrators", string.Join(",", list.ToArray()));
                XmlElementWriter.WriteElement(this.Writer, "SiteClientTag", this.SiteClientTag);
                XmlElementWriter.WriteElement(this.Writer, "SiteLogoDescription", web.SiteLogoDescription);
                XmlElementWriter.WriteElement(this.Writer, "SiteLogoUrl", web.SiteLogoUrl);
                XmlElementWriter.WriteElement(this.Writer, "SiteUserInfoList", web.SiteUserInfoList.Title);
                XmlElementWriter.WriteElement(this.Writer, "SiteUsers", web.SiteUsers);
                XmlElementWriter.WriteElement(this.Writer, "SupportedUICultures", "");
                XmlElementWriter.WriteElement(this.Writer, "SyndicationEnabled", web.SyndicationEnabled);
                XmlElementWriter.WriteElement(this.Writer, "ThemedCssFolderUrl", "");
                XmlElementWriter.WriteElement(this.Writer, "Title", web.Title);
                XmlElementWriter.WriteElement(this.Writer, "TreeViewEnabled", web.TreeViewEnabled);
                XmlElementWriter.WriteElement(this.Writer, "UICulture", "");
                XmlElementWriter.WriteElement(this.Writer, "UIVersion", "");
                XmlElementWriter.WriteElement(this.Writer, "Url", web.Url);
                XmlElementWriter.WriteElement(this.Writer, "UserCustomActions", "");
                XmlElementWriter.WriteElement(this.Writer, "UserIsSiteAdmin", web.UserIsSiteAdmin);
                XmlElementWriter.WriteElement(this.Writer, "UserIsWebAdmin", web.UserIsWebAdmin);
                XmlElementWriter.WriteElement(this.Writer, "UserResources", "");
                // Users, ViewStyles and WorkflowTemplates below use the same comma-after-each-name
                // pattern and end with a trailing comma when non-empty.
                string text2 = string.Empty;
                foreach (SPUser sPUser2 in web.Users)
                {
                    text2 = text2 + sPUser2.Name + ",";
                }
                XmlElementWriter.WriteElement(this.Writer, "Users", text2);
                string text3 = string.Empty;
                foreach (SPViewStyle sPViewStyle in web.ViewStyles)
                {
                    text3 = text3 + sPViewStyle.Title + ",";
                }
                XmlElementWriter.WriteElement(this.Writer, "ViewStyles", text3);
                // Webs.Count counts direct child webs only, not deeper descendants.
                XmlElementWriter.WriteElement(this.Writer, "Webs", web.Webs.Count.ToString());
                XmlElementWriter.WriteElement(this.Writer, "WebTemplate", web.WebTemplate);
                XmlElementWriter.WriteElement(this.Writer, "WebTemplateId", web.WebTemplateId);
                XmlElementWriter.WriteElement(this.Writer, "WorkflowAssociations", "");
                XmlElementWriter.WriteElement(this.Writer, "Workflows", "");
                string str = string.Empty;
                foreach (SPWorkflowTemplate sPWorkflowTemplate in web.WorkflowTemplates)
                {
                    str = str + sPWorkflowTemplate.Name + ",";
                }
                XmlElementWriter.WriteElement(this.Writer, "WorkflowTemplates", str);
            }
            catch (Exception ex5)
            {
                // Recorded under "Web", the same tag OnCollect uses, so error entries from the two
                // share a tag.
                AddErrorEntry(new string[] { "Web", ex5.Message });
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Collecting General data", new string[]
                 {
                        ex5.Message
                 });
            }
            // Returned on success and after a caught failure alike.
            return true;
        }
        /// <summary>
        /// Delegates writing of one site column to FieldExporter.GetSiteColumn and absorbs its
        /// exceptions under "WebFields", so the caller's loop moves on to the next field.
        /// </summary>
        private void CollectField(FieldExporter fieldRendering, SPField field)
        {
            try
            {
                fieldRendering.GetSiteColumn(field, this.Writer);
            }
            catch (Exception ex)
            {
                AddErrorEntry(new string[] { "WebFields", ex.Message });
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "SiteColumns", new string[]
                {
                        ex.Message
                });
            }
        }
        /// <summary>
        /// Passes straight to GroupWriter.GetGroup with no error handling; exceptions propagate to
        /// OnCollect's catch.
        /// </summary>
        private void CollectGroup(GroupWriter sPGroup, SPGroup group)
        {
            sPGroup.GetGroup(group, this.Writer);
        }
        /// <summary>
        /// Writes one ContentType per content type of the web. isContentTypeReport is written as
        /// the first child and decides whether ColumnReferences is included. Parent, ParentWeb and
        /// ResourceFolder are dereferenced directly; an exception there ends that item with the
        /// fields written so far, recorded under "ContentTypes". Returns true.
        /// </summary>
        private bool CollectContentTypes(SPContentTypeCollection contentTypesCollection, bool isContentTypeReport)
        {
            try
            {
                this.Writer.WriteStartElement("ContentTypes");
                foreach (SPContentType sPContentType in contentTypesCollection)
                {
                    try
                    {
                        // CurrentContentType tracks the content type currently being written.
                        this.CurrentContentType = sPContentType;
                        this.Writer.WriteStartElement("ContentType");
                        XmlElementWriter.WriteElement(this.Writer, "IsContentTypeReport", isContentTypeReport.ToString());
                        XmlElementWriter.WriteElement(this.Writer, "Description", sPContentType.Description);
                        XmlElementWriter.WriteElement(this.Writer, "DescriptionResource", "");
                        XmlElementWriter.WriteElement(this.Writer, "DisplayFormTemplateName", sPContentType.DisplayFormTemplateName);
                        XmlElementWriter.WriteElement(this.Writer, "DisplayFormUrl", sPContentType.DisplayFormUrl);
                        XmlElementWriter.WriteElement(this.Writer, "DocumentTemplate", sPContentType.DocumentTemplate);
                        XmlElementWriter.WriteElement(this.Writer, "DocumentTemplateUrl", sPContentType.DocumentTemplateUrl);
                        XmlElementWriter.WriteElement(this.Writer, "EditFormTemplateName", sPContentType.EditFormTemplateName);
                        XmlElementWriter.WriteElement(this.Writer, "EditFormUrl", sPContentType.EditFormUrl);
                        // Event receiver, field link and workflow association counts fall back to
                        // 0 when the collection is null.
                        XmlElementWriter.WriteElement(this.Writer, "EventReceivers", (sPContentType.EventReceivers == null) ? 0 : sPContentType.EventReceivers.Count);
                        XmlElementWriter.WriteElement(this.Writer, "FeatureId", "");
                        XmlElementWriter.WriteElement(this.Writer, "FieldLinksCount", (sPContentType.FieldLinks == null) ? 0 : sPContentType.FieldLinks.Count);
                        string text = string.Empty;
                        // ColumnReferences lists field internal names, each followed by a comma,
                        // e.g. "Title,Created,".
                        if (isContentTypeReport)
                        {
                            foreach (SPField sPField in sPContentType.Fields)
                            {
                                text = text + sPField.InternalName + ",";
                            }
                            XmlElementWriter.WriteElement(this.Writer, "ColumnReferences", text);
                        }
                        XmlElementWriter.WriteElement(this.Writer, "Group", sPContentType.Group);
                        XmlElementWriter.WriteElement(this.Writer, "Hidden", sPContentType.Hidden);
                        XmlElementWriter.WriteElement(this.Writer, "Id", sPContentType.Id.ToString());
                        XmlElementWriter.WriteElement(this.Writer, "JSLink", this.JSLink);
                        XmlElementWriter.WriteElement(this.Writer, "MobileDisplayFormUrl", "");
                        XmlElementWriter.WriteElement(this.Writer, "MobileEditFormUrl", "");
                        XmlElementWriter.WriteElement(this.Writer, "MobileNewFormUrl", "");
                        XmlElementWriter.WriteElement(this.Writer, "Name", sPContentType.Name);
                        XmlElementWriter.WriteElement(this.Writer, "NameResource", "");
                        XmlElementWriter.WriteElement(this.Writer, "NewDocumentControl", sPContentType.NewDocumentControl);
                        XmlElementWriter.WriteElement(this.Writer, "NewFormTemplateName", sPContentType.NewFormTemplateName);
                        XmlElementWriter.WriteElement(this.Writer, "NewFormUrl", sPContentType.NewFormUrl);
                        XmlElementWriter.WriteElement(this.Writer, "Parent", sPContentType.Parent.Name);
                        XmlElementWriter.WriteElement(this.Writer, "ParentWeb", sPContentType.ParentWeb.Url);
                        XmlElementWriter.WriteElement(this.Writer, "ReadOnly", sPContentType.ReadOnly);
                        XmlElementWriter.WriteElement(this.Writer, "RequireClientRenderingOnNew", sPContentType.RequireClientRenderingOnNew);
                        XmlElementWriter.WriteElement(this.Writer, "ResourceFolder", sPContentType.ResourceFolder.ToString());
                        XmlElementWriter.WriteElement(this.Writer, "Scope", sPContentType.Scope);
                        XmlElementWriter.WriteElement(this.Writer, "Sealed", sPContentType.Sealed);
                        XmlElementWriter.WriteElement(this.Writer, "Version", sPContentType.Version);
                        XmlElementWriter.WriteElement(this.Writer, "WorkflowAssociationsCount", (sPContentType.WorkflowAssociations == null) ? 0 : sPContentType.WorkflowAssociations.Count);
                    }
                    catch (Exception ex)
                    {
                        AddErrorEntry(new string[] { "ContentTypes", ex.Message });
                        DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Collecting ContentType data", new string[]
                        {
                                ex.Message
                        });
                    }
                    finally
                    {
                        // Closes the ContentType element even after a failure so the next one is
                        // not nested inside it.
                        this.Writer.WriteEndElement();
                    }
                }
            }
            catch (Exception ex2)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Enumarating ContentType data", new string[]
                {
                        ex2.Message
                });
            }
            finally
            {
                this.Writer.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Writes one Level per role definition with id, name, base permissions, description,
        /// hidden flag, order and type. Convert.ToString on BasePermissions gives the flags enum's
        /// text, naming each set permission. Item failures go under "PermissionLevels"; enumeration
        /// failures are only logged. Returns true.
        /// </summary>
        private bool CollectPermissionLevels(SPRoleDefinitionCollection roleDefinitions)
        {
            try
            {
                this.Writer.WriteStartElement("WebPermissionLevels");
                foreach (SPRoleDefinition sPRoleDefinition in roleDefinitions)
                {
                    try
                    {
                        this.Writer.WriteStartElement("Level");
                        XmlElementWriter.WriteElement(this.Writer, "Id", sPRoleDefinition.Id);
                        XmlElementWriter.WriteElement(this.Writer, "Name", sPRoleDefinition.Name);
                        XmlElementWriter.WriteElement(this.Writer, "BasePermissions", Convert.ToString(sPRoleDefinition.BasePermissions));
                        XmlElementWriter.WriteElement(this.Writer, "Description", sPRoleDefinition.Description);
                        XmlElementWriter.WriteElement(this.Writer, "Hidden", sPRoleDefinition.Hidden);
                        XmlElementWriter.WriteElement(this.Writer, "Order", sPRoleDefinition.Order);
                        XmlElementWriter.WriteElement(this.Writer, "Type", Convert.ToString(sPRoleDefinition.Type));
                    }
                    catch (Exception ex)
                    {
                        AddErrorEntry(new string[] { "PermissionLevels", ex.Message });
                        DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Collecting permission levels", new string[]
                        {
                                ex.Message
                        });
                    }
                    finally
                    {
                        this.Writer.WriteEndElement();
                    }
                }
            }
            catch (Exception ex2)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Enumerating permission levels", new string[]
                {
                        ex2.Message
                });
            }
            finally
            {
                this.Writer.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Writes built-in templates first, then custom templates, all as Listtemplate elements
        /// with the same fields inside one CustomListTemplates wrapper; readers tell them apart by
        /// IsCustomTemplate. Each loop has its own per-item catch under "WebListTemplates"; if
        /// enumerating the first collection fails, the second is not written. Returns true.
        /// </summary>
        private bool CollectListTemplates(SPListTemplateCollection listTemplates, SPListTemplateCollection customListTemplates)
        {
            try
            {
                this.Writer.WriteStartElement("CustomListTemplates");
                foreach (SPListTemplate sPListTemplate in listTemplates)
                {
                    try
                    {
                        this.Writer.WriteStartElement("Listtemplate");
                        XmlElementWriter.WriteElement(this.Writer, "AllowFolderCreation", sPListTemplate.AllowsFolderCreation);
                        XmlElementWriter.WriteElement(this.Writer, "BaseType", sPListTemplate.BaseType.ToString());
                        XmlElementWriter.WriteElement(this.Writer, "CategoryType", sPListTemplate.CategoryType.ToString());
                        XmlElementWriter.WriteElement(this.Writer, "Description", sPListTemplate.Description);
                        XmlElementWriter.WriteElement(this.Writer, "DocumentTemplate", sPListTemplate.DocumentTemplate);
                        XmlElementWriter.WriteElement(this.Writer, "EditPage", sPListTemplate.EditPage);
                        XmlElementWriter.WriteElement(this.Writer, "FeatureID", sPListTemplate.FeatureId.ToString());
                        XmlElementWriter.WriteElement(this.Writer, "Hidden", sPListTemplate.Hidden);
                        XmlElementWriter.WriteElement(this.Writer, "ImageUrl", sPListTemplate.ImageUrl);
                        XmlElementWriter.WriteElement(this.Writer, "InternalName", sPListTemplate.InternalName);
                        XmlElementWriter.WriteElement(this.Writer, "IsCustomTemplate", sPListTemplate.IsCustomTemplate);
                        XmlElementWriter.WriteElement(this.Writer, "Name", sPListTemplate.Name);
                        XmlElementWriter.WriteElement(this.Writer, "NewPage", sPListTemplate.NewPage);
                        XmlElementWriter.WriteElement(this.Writer, "OnQuickLaunch", sPListTemplate.OnQuickLaunch);
                        XmlElementWriter.WriteElement(this.Writer, "Type", sPListTemplate.Type.ToString());
                        XmlElementWriter.WriteElement(this.Writer, "Unique", sPListTemplate.Unique);
                    }
                    catch (Exception ex)
                    {
                        AddErrorEntry(new string[] { "WebListTemplates", ex.Message });
                        DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Collecting CustomListTemplates ", new string[]
                        {
                                ex.Message
                        });
                    }
                    finally
                    {
                        this.Writer.WriteEndElement();
                    }
                }
                // Same field set as the built-in loop, so both kinds parse with one schema.
                foreach (SPListTemplate sPListTemplate2 in customListTemplates)
                {
                    try
                    {
                        this.Writer.WriteStartElement("Listtemplate");
                        XmlElementWriter.WriteElement(this.Writer, "AllowFolderCreation", sPListTemplate2.AllowsFolderCreation);
                        XmlElementWriter.WriteElement(this.Writer, "BaseType", sPListTemplate2.BaseType.ToString());
                        XmlElementWriter.WriteElement(this.Writer, "CategoryType", sPListTemplate2.CategoryType.ToString());
                        XmlElementWriter.WriteElement(this.Writer, "Description", sPListTemplate2.Description);
                        XmlElementWriter.WriteElement(this.Writer, "DocumentTemplate", sPListTemplate2.DocumentTemplate);
                        XmlElementWriter.WriteElement(this.Writer, "EditPage", sPListTemplate2.EditPage);
                        XmlElementWriter.WriteElement(this.Writer, "FeatureID", sPListTemplate2.FeatureId.ToString());
                        XmlElementWriter.WriteElement(this.Writer, "Hidden", sPListTemplate2.Hidden);
                        XmlElementWriter.WriteElement(this.Writer, "ImageUrl", sPListTemplate2.ImageUrl);
                        XmlElementWriter.WriteElement(this.Writer, "InternalName", sPListTemplate2.InternalName);
                        XmlElementWriter.WriteElement(this.Writer, "IsCustomTemplate", sPListTemplate2.IsCustomTemplate);
                        XmlElementWriter.WriteElement(this.Writer, "Name", sPListTemplate2.Name);
                        XmlElementWriter.WriteElement(this.Writer, "NewPage", sPListTemplate2.NewPage);
                        XmlElementWriter.WriteElement(this.Writer, "OnQuickLaunch", sPListTemplate2.OnQuickLaunch);
                        XmlElementWriter.WriteElement(this.Writer, "Type", sPListTemplate2.Type.ToString());
                        XmlElementWriter.WriteElement(this.Writer, "Unique", sPListTemplate2.Unique);
                    }
                    catch (Exception ex2)
                    {
                        AddErrorEntry(new string[] { "WebListTemplates", ex2.Message });
                        DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Collecting CustomListTemplates ", new string[]
                         {
                                ex2.Message
                         });
                    }
                    finally
                    {
                        this.Writer.WriteEndElement();
                    }
                }
            }
            catch (Exception ex3)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Enumerating CustomListTemplates ", new string[]
                {
                        ex3.Message
                });
            }
            finally
            {
                // Closes the CustomListTemplates wrapper after both loops, including after an
                // enumeration failure.
                this.Writer.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Writes one RoleDefinition with the role's properties and the account type, then a Group
        /// child when isUser is false or a User child when it is true. The matching argument must
        /// be non-null: group for the Group child, user for the User child; a null one throws, is
        /// logged, and the finally closes the element with what was written. For a group, Member is
        /// the member's login or empty; for a user, it is the loginName argument.
        /// </summary>
        private bool WriteRoleDefinition(SPRoleDefinition roleDefinition, SPUser user, SPGroup group, bool isUser, string loginName, string accountType)
        {
            try
            {
                this.Writer.WriteStartElement("RoleDefinition");
                XmlElementWriter.WriteElement(this.Writer, "BasePermissions", Convert.ToString(roleDefinition.BasePermissions));
                XmlElementWriter.WriteElement(this.Writer, "Description", roleDefinition.Description);
                XmlElementWriter.WriteElement(this.Writer, "Hidden", roleDefinition.Hidden);
                XmlElementWriter.WriteElement(this.Writer, "Id", roleDefinition.Id);
                XmlElementWriter.WriteElement(this.Writer, "Name", roleDefinition.Name);
                XmlElementWriter.WriteElement(this.Writer, "Order", roleDefinition.Order);
                XmlElementWriter.WriteElement(this.Writer, "ParentWeb", roleDefinition.ParentWeb);
                XmlElementWriter.WriteElement(this.Writer, "Type", roleDefinition.Type);
                XmlElementWriter.WriteElement(this.Writer, "Xml", roleDefinition.Xml);
                XmlElementWriter.WriteElement(this.Writer, "AccountType", accountType);
                // isUser, not which argument is null, chooses the child element.
                if (!isUser)
                {
                    this.Writer.WriteStartElement("Group");
                    XmlElementWriter.WriteElement(this.Writer, "Name", group.Name);
                    XmlElementWriter.WriteElement(this.Writer, "ID", group.ID);
                    XmlElementWriter.WriteElement(this.Writer, "Description", group.Description);
                    XmlElementWriter.WriteElement(this.Writer, "Owner", group.Owner);
                    // A null user means the group had no members; Member is then written empty.
                    if (user != null)
                    {
                        XmlElementWriter.WriteElement(this.Writer, "Member", user.LoginName);
                    }
                    else
                    {
                        XmlElementWriter.WriteElement(this.Writer, "Member", "");
                    }
                    this.Writer.WriteEndElement();
                }
                else
                {
                    // loginName is the resolved AD member name passed by CollectRoleDefinitions,
                    // or empty for a plain user.
                    this.Writer.WriteStartElement("User");
                    XmlElementWriter.WriteElement(this.Writer, "Name", user.Name);
                    XmlElementWriter.WriteElement(this.Writer, "ID", user.ID);
                    XmlElementWriter.WriteElement(this.Writer, "LoginName", user.LoginName);
                    XmlElementWriter.WriteElement(this.Writer, "Member", loginName);
                    this.Writer.WriteEndElement();
                }
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Collecting SitePermission", new string[]
                {
                        ex.Message
                });
            }
            finally
            {
                this.Writer.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Writes one Feature per activated feature of the web, read from its definition. Title and
        /// description are localized with the server language from GetSharePointLocaleId.
        /// Per-feature failures are only logged; enumeration failure records "WebFeatures". Returns
        /// true.
        /// </summary>
        private bool CollectFeatures(SPFeatureCollection features)
        {
            int num = features.Count;
            if (features != null)
            {
                try
                {
                    this.Writer.WriteStartElement("Features");
                    // GetSharePointLocaleId falls back to the current UI culture's LCID, so the
                    // constructor gets an LCID that exists on this machine.
                    CultureInfo cultureInfo = new CultureInfo(this.GetSharePointLocaleId());
                    foreach (SPFeature sPFeature in features)
                    {
                        try
                        {
                            this.Writer.WriteStartElement("Feature");
                            SPFeatureDefinition definition = sPFeature.Definition;
                            SPFeatureDependencyCollection activationDependencies = definition.ActivationDependencies;
                            XmlElementWriter.WriteElement(this.Writer, "ActivateOnDefault", definition.ActivateOnDefault);
                            XmlElementWriter.WriteElement(this.Writer, "AlwaysForceInstall", definition.AlwaysForceInstall.ToString());
                            XmlElementWriter.WriteElement(this.Writer, "AutoActivateInCentralAdmin", definition.AutoActivateInCentralAdmin);
                            List<string> list = new List<string>();
                            // Each activation dependency is resolved to a display name through the
                            // farm's feature definitions by its FeatureId.
                            foreach (SPFeatureDependency sPFeatureDependency in activationDependencies)
                            {
                                list.Add(definition.Farm.FeatureDefinitions[sPFeatureDependency.FeatureId].DisplayName);
                            }
                            // Names are joined with "\r\n," so dependencies A and B give
                            // "A\r\n,B".
                            XmlElementWriter.WriteElement(this.Writer, "ActivationDependencyFeature", string.Join("\r\n,", list.ToArray()));
                            XmlElementWriter.WriteElement(this.Writer, "CompatibilityLevel", "");
                            XmlElementWriter.WriteElement(this.Writer, "DefaultResourceFile", definition.DefaultResourceFile);
                            // DisplayName is read through SPPersistedObject; FolderName below is
                            // written from the same value.
                            XmlElementWriter.WriteElement(this.Writer, "DisplayName", ((SPPersistedObject)definition).DisplayName);
                            XmlElementWriter.WriteElement(this.Writer, "Description", definition.GetDescription(cultureInfo));
                            XmlElementWriter.WriteElement(this.Writer, "FolderName", ((SPPersistedObject)definition).DisplayName);
                            XmlElementWriter.WriteElement(this.Writer, "Hidden", definition.Hidden);
                            XmlElementWriter.WriteElement(this.Writer, "Id", definition.Id.ToString());
                            XmlElementWriter.WriteElement(this.Writer, "Name", definition.GetTitle(cultureInfo));
                            XmlElementWriter.WriteElement(this.Writer, "Scope", "");
                            XmlElementWriter.WriteElement(this.Writer, "Status", ((SPPersistedObject)definition).Status.ToString());
                            XmlElementWriter.WriteElement(this.Writer, "Version", definition.Version.Major + "." + definition.Version.Minor);

                        }
                        catch (Exception ex)
                        {
                            DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Collecting Features data", new string[]
                            {
                                ex.Message
                            });
                        }
                        finally
                        {
                            // Closes the Feature element even after a failure so later features
                            // stay siblings.
                            this.Writer.WriteEndElement();
                        }
                    }
                }
                catch (Exception ex2)
                {
                    AddErrorEntry(new string[] { "WebFeatures", ex2.Message });
                    DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "Enumarating Features", new string[]
                   {ex2.Message
                   });
                }
                finally
                {
                    this.Writer.WriteEndElement();
                }
            }
            return true;
        }
        /// <summary>
        /// Returns the LCID of the farm's global server language; if reading it throws, logs and
        /// returns the LCID of the thread's CurrentUICulture instead.
        /// </summary>
        internal int GetSharePointLocaleId()
        {
            int num = 0;
            try
            {
                num = SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (Exception ex)
            {
                num = CultureInfo.CurrentUICulture.LCID;
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetSharePointLocaleID", new string[]
                {
                        ex.Message
                });
            }
            return num;
        }
        /// <summary>
        /// Same lookup as GetSharePointLocaleId but returns 0 on failure instead of a UI culture
        /// LCID, converted to uint for GetAvailableWebTemplates.
        /// </summary>
        internal uint GetSharePointLocaleIdUnsigned()
        {
            int num = 0;
            try
            {
                num = SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetSharePointLocaleID", new string[]
                {
                        ex.Message
                });
            }
            // Convert.ToUInt32 throws OverflowException on a negative int; the values here are
            // LCIDs or 0.
            return Convert.ToUInt32(num);
        }
        /// <summary>
        /// Returns "User" for ordinary accounts and "AD group" for domain groups, adding the
        /// group's members to groups when Settings.GlobalCatalogName is set. Any exception is
        /// logged with the user's name and returns the value assigned so far: "" if IsDomainGroup
        /// itself failed, otherwise "AD group".
        /// </summary>
        private string GetAccountType(SPUser user, List<string>groups)
        {
            string result = "";
            try
            {
                if (user.IsDomainGroup)
                {
                    result = "AD group";
                    string gCName = "";
                    string userName = "";
                    string password = "";
                    // Member expansion only happens when a Global Catalog name is configured;
                    // otherwise the result is "AD group" with an empty list.
                    gCName = this.Settings.GlobalCatalogName;
                    if (!string.IsNullOrEmpty(gCName))
                    {
                        string value = null;
                        XmlDocument xmlDocument = new XmlDocument();
                        // LoadXml throws XmlException on malformed user XML, which goes to the
                        // catch with the list unchanged.
                        xmlDocument.LoadXml(user.Xml);
                        if (xmlDocument == null)
                        {
                            DiagnosticsHost.ErrorLogHost.GetInstance().LogError("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", new string[0]);
                        }
                        else
                        {
                            // The SID is taken from the Sid attribute of the first node of
                            // user.Xml; if that attribute is missing, the indexer yields null and
                            // .Value throws into the catch.
                            value = xmlDocument.FirstChild.Attributes["Sid"].Value.ToString();
                            // An empty Sid falls back to the second '|'-separated part of
                            // LoginName, e.g. "prefix|value" gives "value"; a login with no '|'
                            // throws IndexOutOfRangeException into the catch.
                            if (string.IsNullOrEmpty(value))
                            {
                                value = user.LoginName.Split(new char[]
                                {
                                    '|'
                                })[1];
                            }
                            // groups is passed on by ref; member names are added to the caller's
                            // list.
                            this.GetADGroupMembers(gCName, userName, password, user.Name, value, ref groups);
                        }
                        xmlDocument = null;
                    }
                }
                else
                {
                    result = "User";
                }
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("SiteReportCategory", "GetAccountType()", new string[]
                {
                            ex.Message + " - " + user.Name
                });
            }
            return result;
        }
        public bool GetServerSettingsfromXML(string xmlFilePath, string sqlServerName, string sqlAuthenticationMode, string sqlUserName, string sqlpassword, string exportPath, string exportFormat, ref string directoryServerName, ref string directoryServerConnectOption, ref string directoryServerUserName, ref string directoryServerPassword)
        {
            bool result = false;
            try
            {
                result = true;
            }
            catch (Exception ex2)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetServerSettingsFromXML()", new string[]
                {
                                ex2.Message
                });
            }
            return result;
        }
        public void GetADGroupMembers(string GCName, string userName, string password, string groupName, string sidValue, ref List<string> memberCollection)
        {
            DirectoryEntry directoryEntry = null;
            DirectorySearcher directorySearcher = null;
            string text = "";
            string text2 = "";
            // name, objectsid and member are loaded; only member is read from the results below.
            string[] propertiesToLoad = new string[]
            {
                "name",
                "objectsid",
                "member"
            };
            // sidValue is escaped so characters special in an LDAP filter cannot change the
            // filter's structure.
            string filter = "(&(ObjectClass=group)(objectSid=" + EscapeLdapFilterValue(sidValue) + "))";
            string text3 = "";
            text = "GC://" + GCName;
            if (!string.IsNullOrEmpty(GCName))
            {
                text += "/";
            }
            text += "RootDSE";
            try
            {
                directoryEntry = new DirectoryEntry(text);
                try
                {
                    // A failure to read the naming context is logged and leaves text2 empty; the
                    // search still runs with a shorter root.
                    text2 = directoryEntry.Properties["DefaultNamingContext"].Value.ToString();
                }
                catch (Exception ex)
                {
                    DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetADGroupMembers()", new string[]
                    {
                                    "Error in retrieving naming context",
                                    ex.Message,
                                    text
                    });
                }
                text = "GC://" + GCName;
                if (!string.IsNullOrEmpty(text2))
                {
                    if (!string.IsNullOrEmpty(GCName))
                    {
                        text += "/";
                    }
                    text += text2;
                }
                directoryEntry = null;
                try
                {
                    directoryEntry = new DirectoryEntry(text);
                    try
                    {
                        // Subtree search from the naming context finds the group wherever it sits
                        // below that root.
                        directorySearcher = new DirectorySearcher(directoryEntry, filter, propertiesToLoad, SearchScope.Subtree);
                        try
                        {
                            SearchResultCollection searchResultCollection = directorySearcher.FindAll();
                            // Zero matches is logged with the group name and adds nothing.
                            if (searchResultCollection.Count >= 1)
                            {
                                SecurityIdentifier securityIdentifier;
                                Type type;
                                IdentityReference identityReference;
                                foreach (SearchResult searchResult in searchResultCollection)
                                {
                                    // A matching group with no member values is logged and adds
                                    // nothing.
                                    if (searchResult.Properties["member"].Count >= 1)
                                    {
                                        foreach (object obj in searchResult.Properties["member"])
                                        {
                                            text3 = obj.ToString();
                                            try
                                            {
                                                directoryEntry = null;
                                                text = "LDAP://" + GCName;
                                                if (!string.IsNullOrEmpty(GCName))
                                                {
                                                    text += "/";
                                                }
                                                text += text3;
                                                directoryEntry = new DirectoryEntry(text);
                                                try
                                                {
                                                    text3 = directoryEntry.Name;
                                                    // Name gives the entry's RDN; when it starts with
                                                    // "CN=" the remainder is kept, so "CN=abc" (length
                                                    // 6) becomes Substring(3, 3) = "abc". When "CN="
                                                    // appears at a later position the range runs past
                                                    // the end and throws, leaving text3 as the full RDN.
                                                    text3 = text3.Substring(text3.IndexOf("CN=") + 3, text3.Length - 3);
                                                    securityIdentifier = null;
                                                    type = typeof(NTAccount);
                                                    identityReference = null;
                                                    try
                                                    {
                                                        // A remainder in SID string form parses; if it is an
                                                        // account SID, Translate to NTAccount turns it into
                                                        // DOMAIN\name. A plain name makes the constructor
                                                        // throw, which is logged and leaves text3 as that
                                                        // name.
                                                        securityIdentifier = new SecurityIdentifier(text3);
                                                        if (securityIdentifier.IsAccountSid())
                                                        {
                                                            identityReference = securityIdentifier.Translate(type);
                                                            text3 = identityReference.ToString();
                                                        }
                                                    }
                                                    catch (Exception ex2)
                                                    {
                                                        DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetADGroupMembers()", new string[]
                                                         {
                                                                "Error in finding name of SID",
                                                                ex2.Message,
                                                                text3
								                        });
                                                    }
                                                    type = null;
                                                    identityReference = null;
                                                    securityIdentifier = null;
                                                    directoryEntry = null;
                                                }
                                                catch (Exception ex3)
                                                {
                                                    DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetADGroupMembers()", new string[]
                                                   {
                                                    "Error in find of Native Path  to retrieve member properties",
                                                    ex3.Message,
                                                    text
                                                   });
                                                }
                                            }
                                            catch (Exception ex4)
                                            {
                                                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetADGroupMembers()", new string[]
                                                 {
                                                    "Error in find of ads path to retrieve member properties",
                                                    ex4.Message,
                                                    text
                                                 });
                                            }
                                            // Added in every case, so the list receives the
                                            // translated account, the plain name or the DN,
                                            // depending on how far resolution got.
                                            memberCollection.Add(text3);
                                        }
                                    }
                                    else
                                    {
                                        DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetADGroupMembers()", new string[]
                                        {
                                            "No members found for the given group",
                                            groupName
                                        });
                                    }
                                }
                            }
                            else
                            {
                                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetADGroupMembers()", new string[]
                                 {
                                    "No matching group found, since search result is zero",
                                    groupName
                                 });
                            }
                            // The result collection is disposed on the normal path after all
                            // members are read.
                            searchResultCollection.Dispose();
                            searchResultCollection = null;
                        }
                        catch (Exception ex5)
                        {
                            DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetADGroupMembers()", new string[]
                            {
                                "Error in find of ads path to retrieve properties",
                                ex5.Message,
                                text
                            });
                        }
                    }
                    catch (Exception ex6)
                    {
                        DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetADGroupMembers()", new string[]
                        {
                                "Error in search of ads path to retrieve properties",
                                ex6.Message,
                                text
                        });
                    }
                    directorySearcher = null;
                }
                catch (Exception ex7)
                {
                    DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetADGroupMembers()", new string[]
                    {
                                "Error in binding to ads path to retrieve properties",
                                ex7.Message,
                                text
                    });
                }
                directoryEntry = null;
            }
            catch (Exception ex8)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetADGroupMembers()", new string[]
                   {
                                "Error in binding to ads path to retrieve naming context",
                                ex8.Message,
                                text
                   });
            }
            directoryEntry = null;
        }
        /// <summary>
        /// Escapes \ * ( ) and NUL as a backslash plus two hex digits, following LDAP search-filter
        /// syntax, e.g. "a(b)*" becomes "a\28b\29\2a". Each input character is handled once, so
        /// backslashes added here are never escaped again. Null or empty input is returned
        /// unchanged.
        /// </summary>
        private static string EscapeLdapFilterValue(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }
            StringBuilder builder = new StringBuilder();
            foreach (char c in value)
            {
                switch (c)
                {
                    case '\\':
                        builder.Append("\\5c");
                        break;
                    case '*':
                        builder.Append("\\2a");
                        break;
                    case '(':
                        builder.Append("\\28");
                        break;
                    case ')':
                        builder.Append("\\29");
                        break;
                    case '\0':
                        builder.Append("\\00");
                        break;
                    default:
                        builder.Append(c);
                        break;
                }
            }
            return builder.ToString();
        }
        public string GetUserNameinADORNTFormat(int userNameFormat, string userNameinNTFormat)
        {
            string result = null;
            try
            {
                string text = "";
                string[] array = null;
                if (!string.IsNullOrEmpty(userNameinNTFormat))
                {
                    if (userNameFormat == 1)
                    {
                        text = userNameinNTFormat;
                        // IndexOf returns -1 when absent, so this branch takes every name not
                        // starting with a backslash, including names without one.
                        if (userNameinNTFormat.IndexOf("\\") != 0)
                        {
                            array = userNameinNTFormat.Split(new char[]
                            {
                                '\\'
                            });
                            if (array.Length > 1)
                            {
                                text = "cn=" + array[1] + ",dc=" + array[0] + ",cn=admin";
                            }
                        }
                        else if (userNameinNTFormat.IndexOf(",cn=admin") == 0)
                        {
                            text = userNameinNTFormat + ",cn=admin";
                        }
                        else
                        {
                            text = userNameinNTFormat;
                        }
                    }
                    else if (userNameFormat == 0)
                    {
                        text = userNameinNTFormat;
                        if (userNameinNTFormat.IndexOf(",cn=admin") != 0)
                        {
                            userNameinNTFormat = userNameinNTFormat.Replace(",cn=admin", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("cn=", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("dc=", "");
                            array = userNameinNTFormat.Split(new char[]
                            {
                                ','
                            });
                            // A name with no comma has one part, so array[1] throws and the catch
                            // makes the result null.
                            text = array[1] + "\\" + array[0];
                        }
                        else if (userNameinNTFormat.IndexOf(",dc=") != 0)
                        {
                            userNameinNTFormat = userNameinNTFormat.Replace(",cn=admin", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("cn=", "");
                            userNameinNTFormat = userNameinNTFormat.Replace("dc=", "");
                            array = userNameinNTFormat.Split(new char[]
                            {
                                ','
                            });
                            text = array[1] + "\\" + array[0];
                        }
                        else
                        {
                            text = userNameinNTFormat;
                        }
                    }
                }
                // text starts as "", so unmatched formats and empty input both end here as "".
                result = text;
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebDataCollector", "GetUserNameinADORNTFormat()", new string[0]);
            }
            return result;
        }
    }
}
