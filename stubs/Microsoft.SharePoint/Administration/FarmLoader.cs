// Stand-in for SharePoint's server object model: builds the in-memory farm from a small XML file.
// The file's path comes from the environment variable SPSTUB_FARM_FILE or, when that is unset,
// from the appSettings key "SharePointFarmFile" of the running program's .config. Without either
// the farm is empty. See farm.example.xml beside this project for the format.
// Times and changes, alerts, list workflows and file versions are read in FarmLoader.History.cs.
// The file also states external-resource URLs (ExternalResource), a web application's features, mail
// settings (Mail) and RightsMask, a site's TrimAuditLog and sandboxed solutions (SandboxedSolution), a
// file's CheckOut and an item's own Permission elements; the User Information List gets the site's users.
// Policy values are attributes named as the settings they set: a web application's resource throttling,
// self-service site creation, site use confirmation and deletion and SharePoint Designer settings, DefaultQuotaTemplate
// and DefaultTimeZone, a site's SharePoint Designer settings and QuotaTemplate, a web's Locale and TimeZone; an Item's
// or File's Author and Editor. A web workflow's Task is dated by its Created and Modified, else by its workflow's Started and LastRun.
// A Folder is dated as an Item is; a Site's LastSecurityModifiedDate is its last security change, else its Created.
using System;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Microsoft.SharePoint.Workflow;

namespace Microsoft.SharePoint.Administration
{
    public static partial class FarmLoader
    {
        public const string EnvironmentVariable = "SPSTUB_FARM_FILE";
        public const string AppSettingKey = "SharePointFarmFile";

        /// <summary>The farm file named by the settings, or null when none is set.</summary>
        public static string FarmFilePath
        {
            get
            {
                string path = Environment.GetEnvironmentVariable(EnvironmentVariable);
                if (string.IsNullOrEmpty(path))
                {
                    try { path = ConfigurationManager.AppSettings[AppSettingKey]; } catch (ConfigurationErrorsException) { path = null; }
                }
                return string.IsNullOrEmpty(path) ? null : path;
            }
        }

        internal static SPFarm LoadFromSettings()
        {
            string path = FarmFilePath;
            if (path == null) return null;
            if (!File.Exists(path)) throw new FileNotFoundException("SharePoint farm file not found: " + path, path);
            return Load(path);
        }

        public static SPFarm Load(string path) { return Load(XDocument.Load(path)); }

        static string A(XElement e, string name, string fallback = null) { XAttribute a = e.Attribute(name); return a == null ? fallback : a.Value; }
        static bool B(XElement e, string name) { return string.Equals(A(e, name), "true", StringComparison.OrdinalIgnoreCase); }
        static T En<T>(XElement e, string name, T fallback) where T : struct { T v; return Enum.TryParse(A(e, name) ?? "", true, out v) ? v : fallback; }
        static T V<T>(XElement e, string name, T fallback) { return A(e, name) == null ? fallback : (T)Convert.ChangeType(A(e, name), typeof(T), CultureInfo.InvariantCulture); }

        public static SPFarm Load(XDocument document)
        {
            XElement root = document.Root;
            var farm = new SPFarm();
            SPFarm previous = null;
            farm.Name = A(root, "Name", farm.Name);
            if (A(root, "Id") != null) farm.Id = new Guid(A(root, "Id"));
            if (A(root, "BuildVersion") != null) farm.BuildVersion = new Version(A(root, "BuildVersion"));
            // Objects below look the farm up through SPFarm.Local while being built.
            previous = SwapLocal(farm);
            try
            {
                foreach (XElement s in root.Elements("Server"))
                    farm.Servers.Add(new SPServer(A(s, "Name")) { Address = A(s, "Address", A(s, "Name")), Role = En(s, "Role", SPServerRole.SingleServerFarm) });
                foreach (XElement s in root.Elements("Service"))
                    farm.Services.Add(new SPService(A(s, "Name"), farm) { DisplayName = A(s, "DisplayName") });
                foreach (XElement s in root.Elements("Solution"))
                    farm.Solutions.Add(new SPSolution(A(s, "Name")) { Deployed = B(s, "Deployed"), LastOperationEndTime = DateTime.Now });
                foreach (XElement f in root.Elements("FeatureDefinition"))
                    farm.FeatureDefinitions.Add(new SPFeatureDefinition(new Guid(A(f, "Id")), A(f, "Name"), En(f, "Scope", SPFeatureScope.Web)) { Hidden = B(f, "Hidden") });
                foreach (XElement f in root.Elements("Feature")) farm.ContentService.Features.Add(new Guid(A(f, "Id")), true);
                foreach (XElement q in root.Elements("QuotaTemplate"))
                    farm.ContentService.QuotaTemplates.Add(new SPQuotaTemplate { Name = A(q, "Name"), StorageMaximumLevel = long.Parse(A(q, "StorageMaximumLevel", "0")), StorageWarningLevel = long.Parse(A(q, "StorageWarningLevel", "0")) });

                foreach (XElement r in root.Elements("ExternalResource"))
                {
                    var urls = new SPAlternateUrlCollection(A(r, "Name"));
                    urls.Add(new SPAlternateUrl(A(r, "Url"), SPUrlZone.Default));
                    foreach (XElement u in r.Elements("AlternateUrl")) urls.Add(new SPAlternateUrl(A(u, "Url"), En(u, "Zone", SPUrlZone.Default)));
                    farm.ExternalResources.Add(urls);
                }
                foreach (XElement t in root.Elements("TermStore")) LoadTermStore(t);
                foreach (XElement a in root.Elements("SearchServiceApplication")) LoadSearchApplication(a);

                XElement ca = root.Element("CentralAdministration");
                if (ca != null)
                {
                    var admin = new SPAdministrationWebApplication(A(ca, "Name", "SharePoint Central Administration v4"), A(ca, "Url"));
                    farm.AdministrationWebApplication = admin;
                    admin.WebService = farm.AdministrationService;
                    admin.Parent = admin.WebService;
                    LoadWebApplication(admin, ca);
                }
                foreach (XElement w in root.Elements("WebApplication"))
                {
                    var app = new SPWebApplication(A(w, "Name"), A(w, "Url"));
                    farm.ContentService.WebApplications.Add(app);
                    LoadWebApplication(app, w);
                }
            }
            finally { SwapLocal(previous); }
            ContentDatabaseStore.Write(farm);
            return farm;
        }

        static SPFarm SwapLocal(SPFarm farm)
        {
            SPFarm before = SPFarm.PeekLocal();
            SPFarm.Local = farm;
            return before;
        }

        static void LoadWebApplication(SPWebApplication app, XElement w)
        {
            if (A(w, "Id") != null) app.Id = new Guid(A(w, "Id"));
            app.IisSettings[SPUrlZone.Default].PreferredInstanceId = int.Parse(A(w, "IisSiteId", "0"));
            if (A(w, "ApplicationPool") != null) app.ApplicationPool = new SPApplicationPool(A(w, "ApplicationPool")) { Username = A(w, "ApplicationPoolAccount") };
            foreach (XElement u in w.Elements("AlternateUrl"))
            {
                SPUrlZone zone = En(u, "Zone", SPUrlZone.Default);
                app.AlternateUrls.Add(new SPAlternateUrl(A(u, "Url"), zone));
                if (!app.IisSettings.ContainsKey(zone)) app.IisSettings[zone] = new SPIisSettings(app.Name + " (" + zone + ")", new Uri(A(u, "Url")));
                app.IisSettings[zone].AllowAnonymous = B(u, "AllowAnonymous");
                app.IisSettings[zone].PreferredInstanceId = int.Parse(A(u, "IisSiteId", "0"));
            }
            foreach (XElement p in w.Elements("ManagedPath"))
                if (!app.Prefixes.Contains(A(p, "Name"))) app.Prefixes.Add(A(p, "Name"), En(p, "Type", SPPrefixType.WildcardInclusion));
            foreach (XElement d in w.Elements("ContentDatabase"))
                app.ContentDatabases.Add(A(d, "Server"), A(d, "Name"));
            foreach (XElement b in w.Elements("BlockedFileExtension")) app.BlockedFileExtensions.Add(A(b, "Name"));
            foreach (XElement f in w.Elements("Feature")) app.Features.Add(new Guid(A(f, "Id")), true);
            app.RightsMask = En(w, "RightsMask", app.RightsMask);
            // Resource throttling, self-service site creation, site use confirmation and deletion (periods in days), SharePoint Designer.
            app.MaxItemsPerThrottledOperation = V(w, "MaxItemsPerThrottledOperation", app.MaxItemsPerThrottledOperation);
            app.AllowOMCodeOverrideThrottleSettings = V(w, "AllowOMCodeOverrideThrottleSettings", app.AllowOMCodeOverrideThrottleSettings);
            app.MaxItemsPerThrottledOperationOverride = V(w, "MaxItemsPerThrottledOperationOverride", app.MaxItemsPerThrottledOperationOverride);
            app.MaxQueryLookupFields = V(w, "MaxQueryLookupFields", app.MaxQueryLookupFields);
            app.UnthrottledPrivilegedOperationWindowEnabled = V(w, "UnthrottledPrivilegedOperationWindowEnabled", app.UnthrottledPrivilegedOperationWindowEnabled);
            app.DailyStartUnthrottledPrivilegedOperationsHour = V(w, "DailyStartUnthrottledPrivilegedOperationsHour", app.DailyStartUnthrottledPrivilegedOperationsHour);
            app.DailyStartUnthrottledPrivilegedOperationsMinute = V(w, "DailyStartUnthrottledPrivilegedOperationsMinute", app.DailyStartUnthrottledPrivilegedOperationsMinute);
            app.DailyUnthrottledPrivilegedOperationsDuration = V(w, "DailyUnthrottledPrivilegedOperationsDuration", app.DailyUnthrottledPrivilegedOperationsDuration);
            app.MaxUniquePermScopesPerList = V(w, "MaxUniquePermScopesPerList", app.MaxUniquePermScopesPerList);
            app.ChangeLogRetentionPeriod = TimeSpan.FromDays(V(w, "ChangeLogRetentionPeriod", app.ChangeLogRetentionPeriod.TotalDays));
            app.SelfServiceSiteCreationEnabled = V(w, "SelfServiceSiteCreationEnabled", app.SelfServiceSiteCreationEnabled);
            app.RequireContactForSelfServiceSiteCreation = V(w, "RequireContactForSelfServiceSiteCreation", app.RequireContactForSelfServiceSiteCreation);
            app.SendUnusedSiteCollectionNotifications = V(w, "SendUnusedSiteCollectionNotifications", app.SendUnusedSiteCollectionNotifications);
            app.UnusedSiteNotificationPeriod = TimeSpan.FromDays(V(w, "UnusedSiteNotificationPeriod", app.UnusedSiteNotificationPeriod.TotalDays));
            app.AutomaticallyDeleteUnusedSiteCollections = V(w, "AutomaticallyDeleteUnusedSiteCollections", app.AutomaticallyDeleteUnusedSiteCollections);
            app.UnusedSiteNotificationsBeforeDeletion = V(w, "UnusedSiteNotificationsBeforeDeletion", app.UnusedSiteNotificationsBeforeDeletion);
            app.AllowDesigner = V(w, "AllowDesigner", app.AllowDesigner);
            app.AllowRevertFromTemplate = V(w, "AllowRevertFromTemplate", app.AllowRevertFromTemplate);
            app.AllowMasterPageEditing = V(w, "AllowMasterPageEditing", app.AllowMasterPageEditing);
            app.ShowURLStructure = V(w, "ShowURLStructure", app.ShowURLStructure);
            app.DefaultQuotaTemplate = A(w, "DefaultQuotaTemplate", app.DefaultQuotaTemplate);
            app.DefaultTimeZone = V(w, "DefaultTimeZone", app.DefaultTimeZone);
            foreach (XElement m in w.Elements("Mail"))
            {
                if (A(m, "OutboundServer") != null) app.OutboundMailServiceInstance = new SPOutboundMailServiceInstance(A(m, "OutboundServer"));
                app.OutboundMailSenderAddress = A(m, "From", "");
                app.OutboundMailReplyToAddress = A(m, "ReplyTo", "");
                app.OutboundMailCodePage = int.Parse(A(m, "CodePage", "65001"));
                app.IncomingEmailServerAddress = A(m, "IncomingServer", "");
            }
            foreach (XElement s in w.Elements("Site")) LoadSite(app, s);
        }

        static void LoadSite(SPWebApplication app, XElement s)
        {
            SPSite site = app.Sites.Add(A(s, "Url", "/"), A(s, "Title", ""), A(s, "Description", ""), uint.Parse(A(s, "Language", "1033")),
                A(s, "Template", "STS#0"), A(s, "Owner"), A(s, "OwnerName"), A(s, "OwnerEmail"));
            string db = A(s, "ContentDatabase");
            if (db != null)
            {
                foreach (SPContentDatabase d in app.ContentDatabases) d.Sites.RemoveItem(site);
                app.ContentDatabases[db].Sites.AddItem(site);
            }
            if (A(s, "StorageUsed") != null) site.Usage = new SPSite.UsageInfo { Storage = long.Parse(A(s, "StorageUsed")) };
            SPQuotaTemplate quota = SPWebService.ContentService.QuotaTemplates[A(s, "QuotaTemplate", "")];
            if (quota != null) site.Quota = new SPQuota { QuotaID = quota.QuotaID, StorageMaximumLevel = quota.StorageMaximumLevel, StorageWarningLevel = quota.StorageWarningLevel };
            if (A(s, "QuotaMaximum") != null) site.Quota.StorageMaximumLevel = long.Parse(A(s, "QuotaMaximum"));
            site.TrimAuditLog = B(s, "TrimAuditLog");
            site.AuditLogTrimmingRetention = int.Parse(A(s, "AuditLogTrimmingRetention", "0"));
            if (T(s, "LastSecurityModifiedDate") != null) site.LastSecurityModifiedDate = T(s, "LastSecurityModifiedDate").Value;
            site.AllowDesigner = V(s, "AllowDesigner", site.AllowDesigner);
            site.AllowRevertFromTemplate = V(s, "AllowRevertFromTemplate", site.AllowRevertFromTemplate);
            site.AllowMasterPageEditing = V(s, "AllowMasterPageEditing", site.AllowMasterPageEditing);
            site.ShowURLStructure = V(s, "ShowURLStructure", site.ShowURLStructure);
            foreach (XElement u in s.Elements("SandboxedSolution"))
                site.Solutions.Add(new SPUserSolution(A(u, "Name"), A(u, "Id") == null ? Guid.NewGuid() : new Guid(A(u, "Id")), En(u, "Status", SPUserSolutionStatus.Activated)));
            SPWeb web = site.RootWeb;
            foreach (XElement u in s.Elements("User"))
            {
                SPUser user = web.EnsureUser(A(u, "Login"));
                if (A(u, "Name") != null) user.Name = A(u, "Name");
                if (A(u, "Email") != null) user.Email = A(u, "Email");
                user.IsSiteAdmin = B(u, "SiteAdmin");
            }
            foreach (XElement g in s.Elements("Group"))
            {
                SPMember owner = A(g, "Owner") == null ? (SPMember)site.Owner : web.EnsureUser(A(g, "Owner"));
                web.SiteGroups.Add(A(g, "Name"), owner, null, A(g, "Description", ""));
                SPGroup group = web.SiteGroups[A(g, "Name")];
                foreach (XElement m in g.Elements("Member")) group.AddUser(web.EnsureUser(A(m, "Login")));
                if (A(g, "Role") != null)
                {
                    var assignment = new SPRoleAssignment(group);
                    assignment.RoleDefinitionBindings.Add(web.RoleDefinitions[A(g, "Role")]);
                    web.RoleAssignments.Add(assignment);
                }
            }
            foreach (XElement f in s.Elements("Feature")) site.Features.Add(new Guid(A(f, "Id")), true);
            foreach (XElement t in s.Elements("WebTemplate"))
                site.CustomWebTemplates.Add(new SPWebTemplate(A(t, "Name"), A(t, "Title", A(t, "Name")), int.Parse(A(t, "Id", "1")), web.Language) { Description = A(t, "Description", ""), DisplayCategory = A(t, "Category", "Custom"), IsCustomTemplate = true });
            LoadWebContent(web, s);
            foreach (XElement a in s.Elements("AuditEntry"))
            {
                SPUser user = A(a, "User") == null ? null : web.EnsureUser(A(a, "User"));
                DateTime occurred;
                site.Audit.AddEntry(new SPAuditEntry
                {
                    Event = En(a, "Event", SPAuditEventType.View),
                    EventName = A(a, "EventName"),
                    ItemType = En(a, "ItemType", SPAuditItemType.Document),
                    ItemId = A(a, "ItemId") == null ? ObjectAt(site, A(a, "DocLocation", "")) : new Guid(A(a, "ItemId")),
                    DocLocation = A(a, "DocLocation", ""),
                    UserId = user == null ? -1 : user.ID,
                    Occurred = DateTime.TryParse(A(a, "Occurred", ""), System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal, out occurred) ? occurred : DateTime.UtcNow,
                    SourceName = A(a, "SourceName", ""),
                    EventData = A(a, "EventData", ""),
                    MachineName = A(a, "MachineName", Environment.MachineName),
                    MachineIP = A(a, "MachineIP", "127.0.0.1"),
                });
            }
            LoadUserInformation(web, s);
            FinishTimes(site);
        }

        /// <summary>The User Information List holds an item per user of the site collection (the system
        /// account aside), its ID the user's: Title the name, Name the login, EMail, JobTitle; added when the root web was.</summary>
        static void LoadUserInformation(SPWeb web, XElement s)
        {
            SPList info = web.SiteUserInfoList;
            foreach (SPUser user in web.SiteUsers)
            {
                if (SPUserCollection.Same(user.LoginName, "SHAREPOINT\\system")) continue;
                XElement u = s.Elements("User").FirstOrDefault(x => SPUserCollection.Same(A(x, "Login"), user.LoginName));
                info.NextItemId = user.ID;
                SPListItem item = info.Items.Add();
                item["Title"] = user.Name;
                item["Name"] = user.LoginName;
                item["EMail"] = user.Email;
                item["JobTitle"] = u == null ? "" : A(u, "JobTitle", "");
                item["Created"] = item["Modified"] = web.Created;
                item.Update();
                Stamp(web, web.Created.ToUniversalTime());
            }
        }

        /// <summary>The id of the web, list, file or list item at a site-relative location (as audit entries name them).</summary>
        static Guid ObjectAt(SPSite site, string location)
        {
            string path = "/" + location;
            foreach (SPWeb w in site.AllWebs)
            {
                if (string.Equals(w.ServerRelativeUrl, SPSite.NormalizePath(path), StringComparison.OrdinalIgnoreCase)) return w.ID;
                SPList list = w.Lists.Cast<SPList>().FirstOrDefault(l => string.Equals(l.RootFolder.ServerRelativeUrl, path, StringComparison.OrdinalIgnoreCase));
                if (list != null) return list.ID;
                SPFile file = w.GetFile(path);
                if (file.Exists) return file.UniqueId;
                SPListItem item = w.Lists.Cast<SPList>().SelectMany(l => l.Items.Cast<SPListItem>()).FirstOrDefault(i => string.Equals(SPSite.NormalizePath(w.ServerRelativeUrl + "/" + i.Url), path, StringComparison.OrdinalIgnoreCase));
                if (item != null) return item.UniqueId;
            }
            return Guid.NewGuid();
        }

        static void LoadWebContent(SPWeb web, XElement e)
        {
            if (A(e, "Author") != null) web.Author = web.EnsureUser(A(e, "Author"));
            web.RegionalSettings.LocaleId = V(e, "Locale", web.RegionalSettings.LocaleId);
            if (A(e, "TimeZone") != null) web.RegionalSettings.TimeZone = new SPTimeZone(web.RegionalSettings.TimeZone.ID, TimeZoneInfo.FindSystemTimeZoneById(A(e, "TimeZone")));
            foreach (XElement f in e.Elements("WebFeature")) web.Features.Add(new Guid(A(f, "Id")), true);
            foreach (XElement f in e.Elements("Field"))
                web.Fields.Add(new SPField(web.Fields, A(f, "Type", "Text"), A(f, "Name")) { Group = A(f, "Group", "Custom Columns"), Description = A(f, "Description", ""), Required = B(f, "Required"), DefaultValue = A(f, "Default") });
            foreach (XElement c in e.Elements("ContentType"))
            {
                var type = new SPContentType(web.AvailableContentTypes[A(c, "Parent", "Item")], web.ContentTypes, A(c, "Name")) { Group = A(c, "Group", "Custom Content Types") };
                foreach (XElement r in c.Elements("FieldRef")) type.FieldLinks.Add(new SPFieldLink(web.AvailableFields[A(r, "Name")]));
                web.ContentTypes.Add(type);
            }
            foreach (XElement p in e.Elements("Permission"))
            {
                SPPrincipal principal = A(p, "Group") != null ? (SPPrincipal)web.SiteGroups[A(p, "Group")] : web.EnsureUser(A(p, "Login"));
                var assignment = new SPRoleAssignment(principal);
                assignment.RoleDefinitionBindings.Add(web.RoleDefinitions[A(p, "Role", "Read")]);
                web.RoleAssignments.Add(assignment);
            }
            foreach (XElement l in e.Elements("List")) LoadList(web, l);
            foreach (XElement a in e.Elements("WorkflowAssociation")) LoadWorkflowAssociation(web, a);
            foreach (XElement w in e.Elements("Web"))
            {
                SPWeb child = web.Webs.Add(A(w, "Url"), A(w, "Title", A(w, "Url")), A(w, "Description", ""), uint.Parse(A(w, "Language", "1033")), A(w, "Template", "STS#0"), B(w, "UniquePermissions"), false);
                if (B(w, "UniquePermissions")) child.BreakRoleInheritance(true);
                LoadWebContent(child, w);
            }
            LoadWebTimes(web, e);
        }

        static void LoadList(SPWeb web, XElement l)
        {
            SPListTemplateType type = En(l, "Template", SPListTemplateType.GenericList);
            string title = A(l, "Title");
            string url = A(l, "Url") ?? ((type == SPListTemplateType.DocumentLibrary || type == SPListTemplateType.PictureLibrary) ? title.Replace(" ", "") : "Lists/" + title.Replace(" ", ""));
            SPList list = web.Lists.Add(title, A(l, "Description", ""), url, type);
            if (A(l, "Author") != null) list.Author = web.EnsureUser(A(l, "Author"));
            list.EnableVersioning = B(l, "Versioning");
            list.Hidden = B(l, "Hidden");
            foreach (XElement f in l.Elements("Field"))
                list.Fields.Add(A(f, "Name"), En(f, "Type", SPFieldType.Text), B(f, "Required"));
            foreach (XElement f in l.Elements("Field")) list.Fields[A(f, "Name")].ShowInVersionHistory = B(f, "ShowInVersionHistory");
            foreach (XElement x in l.Elements())
            {
                if (x.Name == "Folder")
                {
                    SPListItem item = list.RootFolder.SubFolders.Add(A(x, "Name")).Item;
                    SetValues(item, x);
                    LoadItemTimes(item, x);
                }
                else if (x.Name == "Item")
                {
                    SPListItem item = list.Items.Add();
                    SetValues(item, x);
                    item.Update();
                    LoadItemState(item, x);
                    LoadItemTimes(item, x);
                }
                else if (x.Name == "File")
                {
                    SPFolder folder = A(x, "Folder") == null ? list.RootFolder : list.RootFolder.SubFolders[A(x, "Folder")];
                    SPFile file = folder.Files.Add(A(x, "Name"), new byte[int.Parse(A(x, "Size", "0"))]);
                    SetValues(file.Item, x);
                    file.Item.SystemUpdate(false);
                    foreach (XElement p in x.Elements("WebPart")) ContentDatabaseStore.AddWebPart(file, A(p, "Title"), int.Parse(A(p, "Size", "0")));
                    LoadItemState(file.Item, x);
                    LoadItemTimes(file.Item, x);
                }
            }
            if (B(l, "UniquePermissions")) list.BreakRoleInheritance(true);
            LoadListTimes(list, l);
        }

        /// <summary>An Item's or File's CheckOut (the file checked out by User, at Date in UTC, of Type) and
        /// Permission elements (the item stops inheriting its permissions and gives these, as a Web's do).</summary>
        static void LoadItemState(SPListItem item, XElement x)
        {
            SPWeb web = item.ParentList.ParentWeb;
            foreach (XElement c in x.Elements("CheckOut"))
            {
                DateTime d;
                item.File.CheckedOutByUser = web.EnsureUser(A(c, "User"));
                item.File.CheckedOutDate = DateTime.TryParse(A(c, "Date", ""), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out d) ? d : DateTime.UtcNow;
                item.File.CheckOutType = En(c, "Type", SPFile.SPCheckOutType.Online);
                item.File.Level = SPFileLevel.Checkout;
            }
            foreach (XElement p in x.Elements("Permission"))
            {
                item.BreakRoleInheritance(true);
                SPPrincipal principal = A(p, "Group") != null ? (SPPrincipal)web.SiteGroups[A(p, "Group")] : web.EnsureUser(A(p, "Login"));
                var assignment = new SPRoleAssignment(principal);
                assignment.RoleDefinitionBindings.Add(web.RoleDefinitions[A(p, "Role", "Read")]);
                item.RoleAssignments.Add(assignment);
            }
        }

        static readonly string[] TaskFields = { "AssignedTo", "DueDate", "Status", "WorkflowOutcome" };
        static readonly SPFieldType[] TaskFieldTypes = { SPFieldType.User, SPFieldType.DateTime, SPFieldType.Choice, SPFieldType.Text };

        /// <summary>A workflow associated with the web (its template found or added by name), the
        /// workflows running on the web from it and their tasks, kept as items of its task list.</summary>
        static void LoadWorkflowAssociation(SPWeb web, XElement a)
        {
            string templateName = A(a, "Template", A(a, "Name"));
            SPWorkflowTemplate template = web.WorkflowTemplates.GetTemplateByName(templateName, CultureInfo.InvariantCulture)
                ?? web.WorkflowTemplates.Add(new SPWorkflowTemplate(Guid.NewGuid(), templateName));
            string taskListTitle = A(a, "TaskList", "Workflow Tasks");
            SPList tasks = web.Lists.TryGetList(taskListTitle) ?? MadeList(web, a.Parent, taskListTitle, SPListTemplateType.Tasks);
            for (int i = 0; i < TaskFields.Length; i++)
                if (!tasks.Fields.ContainsField(TaskFields[i])) tasks.Fields.Add(TaskFields[i], TaskFieldTypes[i], false);
            SPWorkflowAssociation association = SPWorkflowAssociation.CreateWebAssociation(template, A(a, "Name"), tasks, null);
            association.ParentWeb = web;
            association.TaskList = tasks;
            web.WorkflowAssociations.Add(association);
            foreach (XElement w in a.Elements("Workflow"))
            {
                var workflow = new SPWorkflow(null, association);
                workflow.AuthorUser = A(w, "Initiator") == null ? web.Site.Owner : web.EnsureUser(A(w, "Initiator"));
                workflow.Author = workflow.AuthorUser.ID;
                DateTime d;
                if (DateTime.TryParse(A(w, "Started", ""), CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) workflow.Created = d;
                workflow.Modified = DateTime.TryParse(A(w, "LastRun", ""), CultureInfo.InvariantCulture, DateTimeStyles.None, out d) ? d : workflow.Created;
                workflow.InternalState = En(w, "State", SPWorkflowState.Running);
                web.Workflows.Add(workflow);
                foreach (XElement t in w.Elements("Task"))
                {
                    // A task without its own times was created when the workflow started and modified when it last ran.
                    var x = new XElement(t);
                    if (A(t, "Created") == null) { x.SetAttributeValue("Created", A(w, "Started")); if (A(t, "Modified") == null) x.SetAttributeValue("Modified", A(w, "LastRun")); }
                    var task = new SPWorkflowTask(tasks, tasks.NextItemId++);
                    SetValues(task, x);
                    task.Update();
                    workflow.Tasks.AddItem(task);
                    LoadItemTimes(task, x);
                }
            }
        }

        static void LoadTermStore(XElement t)
        {
            var store = Microsoft.SharePoint.Taxonomy.TermStoreCollection.AddToFarm(A(t, "Name"));
            foreach (XElement g in t.Elements("Group"))
            {
                var group = store.CreateGroup(A(g, "Name"));
                foreach (XElement ts in g.Elements("TermSet"))
                {
                    var set = group.CreateTermSet(A(ts, "Name"));
                    foreach (XElement term in ts.Elements("Term")) LoadTerm(set, term);
                }
            }
        }

        static void LoadTerm(Microsoft.SharePoint.Taxonomy.TermSetItem parent, XElement e)
        {
            var term = parent.CreateTerm(A(e, "Name"), 1033);
            if (A(e, "Id") != null) term.Id = new Guid(A(e, "Id"));
            foreach (XElement child in e.Elements("Term")) LoadTerm(term, child);
        }

        static void LoadSearchApplication(XElement a)
        {
            var app = new Microsoft.Office.Server.Search.Administration.SearchServiceApplication(A(a, "Name"));
            Microsoft.Office.Server.Search.Administration.SearchService.Service.SearchApplications.Add(app);
            var schema = new Microsoft.Office.Server.Search.Administration.Schema(app);
            foreach (XElement m in a.Elements("ManagedProperty"))
                schema.AllManagedProperties.Create(A(m, "Name"), En(m, "Type", Microsoft.Office.Server.Search.Administration.ManagedDataType.Text));
            foreach (XElement c in a.Elements("Category"))
            {
                var category = schema.AllCategories.Create(A(c, "Name"), A(c, "Propset") == null ? Guid.NewGuid() : new Guid(A(c, "Propset")));
                foreach (XElement p in c.Elements("CrawledProperty"))
                {
                    var crawled = category.CreateCrawledProperty(A(p, "Name"), false, category.Propset, int.Parse(A(p, "VariantType", "31")));
                    if (A(p, "MapsTo") != null) schema.AllManagedProperties[A(p, "MapsTo")].MapCrawledProperty(crawled);
                }
            }
        }

        static readonly string[] Reserved = { "Name", "Size", "Folder" };

        static void SetValues(SPListItem item, XElement x)
        {
            foreach (XAttribute a in x.Attributes())
            {
                if (Reserved.Contains(a.Name.LocalName) && item.File != null) continue;
                DateTime d;
                if ((a.Name.LocalName == "Created" || a.Name.LocalName == "Modified") && DateTime.TryParse(a.Value, out d)) item[a.Name.LocalName] = d;
                else item[a.Name.LocalName] = a.Value;
            }
            foreach (XElement v in x.Elements("Value")) item[A(v, "Field")] = v.Value;
            // Author and Editor (logins; the Editor is the Author when not given) are user values, and a file's Author and ModifiedBy.
            SPUser author = A(x, "Author") == null ? null : item.ParentList.ParentWeb.EnsureUser(A(x, "Author"));
            SPUser editor = A(x, "Editor") == null ? author : item.ParentList.ParentWeb.EnsureUser(A(x, "Editor"));
            if (author != null) { item["Author"] = author.ID + ";#" + author.Name; if (item.File != null) item.File.Author = author; }
            if (editor != null) { item["Editor"] = editor.ID + ";#" + editor.Name; if (item.File != null) item.File.ModifiedBy = editor; }
        }
    }

    public partial class SPFarm
    {
        internal static SPFarm PeekLocal() { return local; }
    }
}
