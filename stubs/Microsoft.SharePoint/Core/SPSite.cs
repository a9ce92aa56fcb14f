// Stand-in for SharePoint's server object model (Microsoft.SharePoint.SPSite): a site collection of
// the in-memory farm. new SPSite(url) finds the registered site collection whose URL is the longest
// prefix of the given URL in any zone of any web application; every SPSite opened on it (with or
// without a user token) shares the same webs, users, audit log and change log.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint.Administration;

namespace Microsoft.SharePoint
{
    public partial class SPSite : IDisposable
    {
        readonly SPSite store;          // the registered site collection this object was opened on
        readonly Uri openedUri;
        SPUserToken userToken;

        // State of the registered site collection (only read through S).
        SPWeb rootWeb;
        SPUserCollection siteUsers;
        SPGroupCollection siteGroups;
        SPRoleDefinitionCollection roleDefinitions;
        SPAudit audit;
        SPFeatureCollection features;
        SPUserSolutionCollection solutions;
        SPRecycleBinItemCollection recycleBin;
        SPUserCustomActionCollection userCustomActions;
        SPEventReceiverDefinitionCollection eventReceivers;
        internal readonly List<SPChange> ChangeLog = new List<SPChange>();
        internal readonly List<SPAuditEntry> AuditLog = new List<SPAuditEntry>();
        internal int NextPrincipalId = 1;
        internal long NextChangeNumber = 1;

        SPSite S { get { return store ?? this; } }

        /// <summary>Registers a new site collection (used by SPSiteCollection.Add).</summary>
        internal SPSite(SPWebApplication app, string serverRelativeUrl, string title, string template, SPUser ownerTemplate)
        {
            ID = Guid.NewGuid();
            WebApplication = app;
            ServerRelativeUrl = NormalizePath(serverRelativeUrl);
            Created = DateTime.Now;
            Quota = new SPQuota();
            siteUsers = new SPUserCollection(this, null);
            siteGroups = new SPGroupCollection(this, null);
            roleDefinitions = SPRoleDefinitionCollection.CreateDefaults(this);
            audit = new SPAudit(this, null);
            features = new SPFeatureCollection(this);
            solutions = new SPUserSolutionCollection();
            recycleBin = new SPRecycleBinItemCollection();
            userCustomActions = new SPUserCustomActionCollection();
            eventReceivers = new SPEventReceiverDefinitionCollection();
            rootWeb = new SPWeb(this, null, ServerRelativeUrl, title, template);
            RecordChange(new SPChangeWeb(SPChangeType.Add, rootWeb.ID));
            rootWeb.Lists.Add("User Information List", "", "_catalogs/users", SPListTemplateType.UserInformation).Hidden = true;
            // Its items are the users: Title the name, Name the account, EMail and JobTitle.
            SPFieldCollection userFields = rootWeb.Lists["User Information List"].Fields;
            userFields.Add(new SPField(userFields, "Text", "Account") { InternalName = "Name", StaticName = "Name" });
            userFields.Add("EMail", SPFieldType.Text, false);
            userFields.Add("JobTitle", SPFieldType.Text, false);
        }

        public SPSite(string requestUrl) : this(requestUrl, (SPUserToken)null) { }

        public SPSite(string requestUrl, SPUserToken userToken)
        {
            openedUri = new Uri(requestUrl);
            store = FindSite(openedUri);
            if (store == null) throw new System.IO.FileNotFoundException("The site " + requestUrl + " could not be found in the Web application.");
            this.userToken = userToken;
        }

        public SPSite(Guid id) : this(id, (SPUserToken)null) { }

        public SPSite(Guid id, SPUserToken userToken)
        {
            store = SPFarm.Local.AllSites().FirstOrDefault(s => s.ID == id);
            if (store == null) throw new System.IO.FileNotFoundException("The site with the id " + id + " could not be found.");
            this.userToken = userToken;
        }

        public SPSite(Guid id, SPUrlZone zone) : this(id) { }
        public SPSite(Guid id, SPUrlZone zone, SPUserToken userToken) : this(id, userToken) { }

        internal static string NormalizePath(string path)
        {
            if (string.IsNullOrEmpty(path)) return "/";
            path = "/" + path.Trim('/');
            return path;
        }

        internal static bool PathStartsWith(string path, string prefix)
        {
            if (prefix == "/") return true;
            return path.Equals(prefix, StringComparison.OrdinalIgnoreCase)
                || path.StartsWith(prefix + "/", StringComparison.OrdinalIgnoreCase);
        }

        static SPSite FindSite(Uri uri)
        {
            SPWebApplication app = SPWebApplication.FindByUrl(uri);
            if (app == null) return null;
            string path = NormalizePath(Uri.UnescapeDataString(uri.AbsolutePath));
            return app.Sites.Items.Where(s => PathStartsWith(path, s.ServerRelativeUrl))
                .OrderByDescending(s => s.ServerRelativeUrl.Length).FirstOrDefault();
        }

        Guid id;
        SPWebApplication webApplication;
        string serverRelativeUrl;
        DateTime created;
        public Guid ID { get { return S.id; } private set { S.id = value; } }
        public SPWebApplication WebApplication { get { return S.webApplication; } private set { S.webApplication = value; } }
        public string ServerRelativeUrl { get { return S.serverRelativeUrl; } private set { S.serverRelativeUrl = value; } }
        public DateTime Created { get { return S.created; } set { S.created = value; } }
        public SPQuota Quota { get { return S.quota; } set { S.quota = value; } }
        SPQuota quota;

        internal SPSite Store { get { return S; } }
        Guid IdOf() { return S.ID; }

        public string Url
        {
            get
            {
                Uri root = null;
                if (openedUri != null) root = new Uri(openedUri.GetLeftPart(UriPartial.Authority));
                if (root == null) root = S.WebApplication.GetResponseUri(SPUrlZone.Default);
                return Combine(root, S.ServerRelativeUrl);
            }
        }

        /// <summary>The full URL of a server-relative URL, on this site collection's host.</summary>
        public string MakeFullUrl(string strUrl)
        {
            return Combine(new Uri(Url), strUrl);
        }

        internal static string Combine(Uri root, string serverRelativeUrl)
        {
            string baseUrl = root == null ? "http://localhost" : root.GetLeftPart(UriPartial.Authority);
            return serverRelativeUrl == "/" ? baseUrl : baseUrl + serverRelativeUrl;
        }

        public SPUrlZone Zone { get { return openedUri == null ? SPUrlZone.Default : S.WebApplication.ZoneOf(openedUri); } }
        public string HostName { get { return new Uri(Url).Host; } }
        public int Port { get { return new Uri(Url).Port; } }
        public string Protocol { get { return new Uri(Url).Scheme + ":"; } }
        public SPWeb RootWeb { get { return S.rootWeb; } }
        public SPWebCollection AllWebs { get { return new SPWebCollection(S.rootWeb.DescendantsAndSelf()); } }
        public SPFeatureCollection Features { get { return S.features; } }
        public SPUserSolutionCollection Solutions { get { return S.solutions; } }
        public SPAudit Audit { get { return S.audit; } }
        public SPRecycleBinItemCollection RecycleBin { get { return S.recycleBin; } }
        public SPUserCustomActionCollection UserCustomActions { get { return S.userCustomActions; } }
        public SPEventReceiverDefinitionCollection EventReceivers { get { return S.eventReceivers; } }
        internal SPUserCollection SiteUsersStore { get { return S.siteUsers; } }
        internal SPGroupCollection SiteGroupsStore { get { return S.siteGroups; } }
        internal SPRoleDefinitionCollection RoleDefinitionsStore { get { return S.roleDefinitions; } }

        public SPUserToken UserToken { get { return userToken; } }
        public SPUserToken SystemAccount { get { return S.rootWeb.EnsureUser("SHAREPOINT\\system").UserToken; } }

        public SPUser Owner { get { return S.owner; } set { S.owner = value; } }
        SPUser owner;
        public SPUser SecondaryContact { get { return S.secondaryContact; } set { S.secondaryContact = value; } }
        SPUser secondaryContact;

        public SPContentDatabase ContentDatabase
        {
            get { return S.WebApplication.ContentDatabases.Items.FirstOrDefault(db => db.Sites.Items.Contains(S)) ?? S.WebApplication.ContentDatabases.Items.FirstOrDefault(); }
        }

        public bool ReadOnly { get { return S.readOnly; } set { S.readOnly = value; } }
        bool readOnly;
        public bool ReadLocked { get { return S.readLocked; } set { S.readLocked = value; } }
        bool readLocked;
        public bool WriteLocked { get { return S.writeLocked; } set { S.writeLocked = value; } }
        bool writeLocked;
        public string LockIssue { get { return S.lockIssue; } set { S.lockIssue = value; } }
        string lockIssue;

        /// <summary>Usage of the site collection: the storage set for it (farm file StorageUsed),
        /// else the bytes of its files and their versions.</summary>
        public UsageInfo Usage
        {
            get
            {
                if (S.usage.HasValue) return S.usage.Value;
                long storage = S.rootWeb.DescendantsAndSelf().SelectMany(w => w.Lists.Items).SelectMany(l => l.Store)
                    .Where(i => i.FileCore != null).Sum(i => i.FileCore.TotalLength);
                return new UsageInfo { Storage = storage };
            }
            set { S.usage = value; }
        }
        UsageInfo? usage;

        public SPWeb OpenWeb() { return OpenWebByUrl(openedUri == null ? S.ServerRelativeUrl : Uri.UnescapeDataString(openedUri.AbsolutePath), false); }
        public SPWeb OpenWeb(string strUrl) { return OpenWebByUrl(strUrl, true); }
        public SPWeb OpenWeb(string strUrl, bool requireExactUrl) { return OpenWebByUrl(strUrl, requireExactUrl); }
        public SPWeb OpenWeb(Guid gWebId)
        {
            SPWeb web = S.rootWeb.DescendantsAndSelf().FirstOrDefault(w => w.ID == gWebId);
            if (web == null) throw new System.IO.FileNotFoundException("There is no Web with the ID " + gWebId);
            return web;
        }

        SPWeb OpenWebByUrl(string url, bool exact)
        {
            string path = url ?? "";
            if (path.StartsWith("http://", StringComparison.OrdinalIgnoreCase) || path.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
                path = Uri.UnescapeDataString(new Uri(path).AbsolutePath);
            else if (!path.StartsWith("/"))
                path = (S.ServerRelativeUrl == "/" ? "" : S.ServerRelativeUrl) + "/" + path;
            path = NormalizePath(path);
            var candidates = S.rootWeb.DescendantsAndSelf().Where(w => PathStartsWith(path, w.ServerRelativeUrl));
            SPWeb web = exact ? candidates.FirstOrDefault(w => string.Equals(w.ServerRelativeUrl, path, StringComparison.OrdinalIgnoreCase))
                              : candidates.OrderByDescending(w => w.ServerRelativeUrl.Length).FirstOrDefault();
            if (web == null) web = new SPWeb(this, path);
            return web;
        }

        public SPChangeToken CurrentChangeToken
        {
            get { return new SPChangeToken(SPChangeCollection.CollectionScope.Site, S.ID, DateTime.Now) { ChangeNumber = S.NextChangeNumber - 1 }; }
        }

        public SPChangeCollection GetChanges() { return GetChanges(new SPChangeQuery(true, true)); }
        public SPChangeCollection GetChanges(SPChangeToken changeToken) { return GetChanges(new SPChangeQuery(true, true) { ChangeTokenStart = changeToken }); }
        public SPChangeCollection GetChanges(SPChangeQuery query) { return SPChangeCollection.Select(S.ChangeLog, query, c => true); }

        internal void RecordChange(SPChange change)
        {
            SPSite s = S;
            change.SiteId = s.ID;
            change.Time = DateTime.UtcNow;
            change.ChangeToken = new SPChangeToken(SPChangeCollection.CollectionScope.Site, s.ID, change.Time) { ChangeNumber = s.NextChangeNumber++ };
            s.ChangeLog.Add(change);
        }

        public bool CheckForPermissions(SPBasePermissions permissions) { return true; }
        public bool AllowUnsafeUpdates { get; set; }
        public bool CatchAccessDeniedException { get; set; }

        public void Close() { }
        public void Dispose() { }

        public override string ToString() { return Url; }

        public partial struct UsageInfo
        {
            public long Storage;
            public long Bandwidth;
            public long Visits;
            public long Hits;
            public long DiscussionStorage;
        }
    }
}

namespace Microsoft.SharePoint.Administration
{
    public partial class SPSiteCollection : Microsoft.SharePoint.SPStoreCollection<SPSite>
    {
        readonly SPWebApplication app;
        internal SPSiteCollection(SPWebApplication app) { this.app = app; }
        public SPSite this[string url]
        {
            get
            {
                string path = url.StartsWith("/") ? url : new Uri(url).AbsolutePath;
                path = SPSite.NormalizePath(path);
                SPSite site = Find(s => Same(s.ServerRelativeUrl, path));
                if (site == null) throw new System.IO.FileNotFoundException(url);
                return new SPSite(SPSite.Combine(app.GetResponseUri(SPUrlZone.Default), site.ServerRelativeUrl));
            }
        }
        public SPSite this[Guid id] { get { return Find(s => s.ID == id); } }
        public IEnumerable<string> Names { get { return Items.Select(s => s.ServerRelativeUrl.TrimStart('/')); } }
        public SPWebApplication WebApplication { get { return app; } }

        /// <summary>Creates a site collection at <paramref name="siteUrl"/> (server-relative or absolute).</summary>
        public SPSite Add(string siteUrl, string ownerLogin, string ownerEmail)
        {
            return Add(siteUrl, null, null, 1033, "STS#0", ownerLogin, null, ownerEmail);
        }

        public SPSite Add(string siteUrl, string title, string description, uint nLCID, string webTemplate, string ownerLogin, string ownerName, string ownerEmail)
        {
            if (app == null) throw new InvalidOperationException("Sites are added through the web application.");
            string path = siteUrl.StartsWith("/") ? siteUrl : new Uri(siteUrl).AbsolutePath;
            var site = new SPSite(app, path, title ?? "", webTemplate, null);
            site.RootWeb.Description = description;
            site.RootWeb.Language = nLCID;
            AddItem(site);
            SPContentDatabase db = app.ContentDatabases.Items.FirstOrDefault();
            if (db == null) db = app.ContentDatabases.Add(null, "WSS_Content");
            db.Sites.AddItem(site);
            if (!string.IsNullOrEmpty(ownerLogin))
            {
                SPUser owner = site.RootWeb.EnsureUser(ownerLogin);
                if (ownerName != null) owner.Name = ownerName;
                if (ownerEmail != null) owner.Email = ownerEmail;
                owner.IsSiteAdmin = true;
                site.Owner = owner;
            }
            return site;
        }

        public void Delete(string siteUrl)
        {
            string path = SPSite.NormalizePath(siteUrl.StartsWith("/") ? siteUrl : new Uri(siteUrl).AbsolutePath);
            SPSite site = Find(s => Same(s.ServerRelativeUrl, path));
            if (site != null) { RemoveItem(site); foreach (SPContentDatabase db in app.ContentDatabases) db.Sites.RemoveItem(site); }
        }
    }
}
