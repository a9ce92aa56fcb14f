// Stand-in for SharePoint's server object model (Microsoft.SharePoint.SPWeb): a web of the
// in-memory farm with its subwebs, lists, fields, content types, users, groups and permissions.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Workflow;

namespace Microsoft.SharePoint
{
    public partial class SPWeb : SPSecurableObject, IDisposable
    {
        readonly SPSite site;
        SPWebCollection webs;
        SPListCollection lists;
        SPFieldCollection fields;
        SPContentTypeCollection contentTypes;
        SPFeatureCollection features;
        SPUserCollection users;
        SPRoleDefinitionCollection roleDefinitions;
        SPFolder rootFolder;

        internal SPWeb(SPSite site, SPWeb parent, string serverRelativeUrl, string title, string template)
        {
            this.site = site;
            ParentWeb = parent;
            ID = Guid.NewGuid();
            ServerRelativeUrl = SPSite.NormalizePath(serverRelativeUrl);
            Title = title ?? "";
            Name = parent == null ? "" : ServerRelativeUrl.Substring(ServerRelativeUrl.LastIndexOf('/') + 1);
            WebTemplate = "STS";
            Configuration = 0;
            if (!string.IsNullOrEmpty(template))
            {
                string[] parts = template.Split('#');
                WebTemplate = parts[0];
                int config; if (parts.Length > 1 && int.TryParse(parts[1], out config)) Configuration = (short)config;
            }
            Created = DateTime.Now;
            LastItemModifiedDate = Created;
            Language = 1033;
            Locale = new CultureInfo(1033);
            UIVersion = 15;
            RegionalSettings = new SPRegionalSettings(this);
            AllProperties = new Hashtable();
            Properties = new SPPropertyBag();
            Exists = true;
            webs = new SPWebCollection(this);
            lists = new SPListCollection(this);
            fields = new SPFieldCollection(this, null);
            contentTypes = new SPContentTypeCollection(this, null);
            features = new SPFeatureCollection(site);
            users = new SPUserCollection(site, this);
            Alerts = new SPAlertCollection();
            UserCustomActions = new SPUserCustomActionCollection();
            EventReceivers = new SPEventReceiverDefinitionCollection();
            WorkflowAssociations = new SPWorkflowAssociationCollection();
            Audit = new SPAudit(site, this);
            rootFolder = new SPFolder(this, null, null, ServerRelativeUrl);
            if (parent == null) { HasUniqueRoleAssignments = true; fields.AddSiteDefaults(); contentTypes.AddDefaults(); }
        }

        /// <summary>An SPWeb that does not exist (OpenWeb on an unknown URL).</summary>
        internal SPWeb(SPSite site, string serverRelativeUrl) : this(site, site.RootWeb, serverRelativeUrl, "", null) { Exists = false; }

        public Guid ID { get; private set; }
        public SPSite Site { get { return site; } }
        public SPWeb ParentWeb { get; private set; }
        public Guid ParentWebId { get { return ParentWeb == null ? Guid.Empty : ParentWeb.ID; } }
        public bool IsRootWeb { get { return ParentWeb == null; } }
        public bool Exists { get; private set; }
        public string Title { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string ServerRelativeUrl { get; private set; }
        public string Url { get { return SPSite.Combine(site.WebApplication.GetResponseUri(SPUrlZone.Default), ServerRelativeUrl); } }
        public DateTime Created { get; set; }
        public DateTime LastItemModifiedDate { get; set; }
        public string WebTemplate { get; set; }
        public int WebTemplateId { get { return Configuration >= 0 ? WebTemplateIdOf(WebTemplate) : 0; } }
        public short Configuration { get; set; }
        public uint Language { get; set; }
        public CultureInfo Locale { get; set; }
        public int UIVersion { get; set; }
        public SPRegionalSettings RegionalSettings { get; set; }
        public Hashtable AllProperties { get; private set; }
        public SPPropertyBag Properties { get; private set; }
        /// <summary>Who created the web; the site collection's owner unless set.</summary>
        public SPUser Author { get { return author ?? site.Owner; } set { author = value; } }
        SPUser author;
        public SPAudit Audit { get; private set; }
        public SPAlertCollection Alerts { get; private set; }
        public SPUserCustomActionCollection UserCustomActions { get; private set; }
        public SPEventReceiverDefinitionCollection EventReceivers { get; private set; }
        public SPWorkflowAssociationCollection WorkflowAssociations { get; private set; }
        public bool AllowUnsafeUpdates { get; set; }
        public SPFolder RootFolder { get { return rootFolder; } }

        static int WebTemplateIdOf(string name)
        {
            switch ((name ?? "").ToUpperInvariant())
            {
                case "STS": return 1;
                case "MPS": return 2;
                case "CENTRALADMIN": return 3;
                case "WIKI": return 4;
                case "BLOG": return 9;
                case "BDR": return 7;
                case "OFFILE": return 14;
                case "SPS": return 20;
                case "SRCHCEN": return 50;
                case "CMSPUBLISHING": return 39;
                case "BLANKINTERNET": return 53;
                case "ENTERWIKI": return 56;
                case "PROJECTSITE": return 6221;
                case "DEV": return 64;
                default: return 1;
            }
        }

        public SPWebCollection Webs { get { return webs; } }
        public SPListCollection Lists { get { return lists; } }
        public SPFieldCollection Fields { get { return fields; } }
        public SPContentTypeCollection ContentTypes { get { return contentTypes; } }
        public SPFeatureCollection Features { get { return features; } }

        /// <summary>Site columns visible here: this web's and its parents'.</summary>
        public SPFieldCollection AvailableFields { get { return new SPFieldCollection(this, null, Ancestry().SelectMany(w => w.fields.Items)); } }
        public SPContentTypeCollection AvailableContentTypes { get { return new SPContentTypeCollection(this, null, Ancestry().SelectMany(w => w.contentTypes.Items)); } }

        IEnumerable<SPWeb> Ancestry() { for (SPWeb w = this; w != null; w = w.ParentWeb) yield return w; }

        internal IEnumerable<SPWeb> DescendantsAndSelf()
        {
            yield return this;
            foreach (SPWeb child in webs.Items)
                foreach (SPWeb w in child.DescendantsAndSelf()) yield return w;
        }

        public SPWebCollection GetSubwebsForCurrentUser() { return new SPWebCollection(webs.Items); }
        public SPWebCollection GetSubwebsForCurrentUser(int webTemplateFilter) { return new SPWebCollection(webs.Items.Where(w => w.WebTemplateId == webTemplateFilter)); }

        // Users and groups: site users and site groups are shared by all webs of the site collection.
        public SPUserCollection SiteUsers { get { return site.SiteUsersStore; } }
        public SPUserCollection AllUsers { get { return site.SiteUsersStore; } }
        public SPUserCollection Users { get { return users; } }
        public SPGroupCollection SiteGroups { get { return site.SiteGroupsStore; } }
        public SPGroupCollection Groups
        {
            get
            {
                var assigned = RoleAssignments.Items.Select(a => a.Member).OfType<SPGroup>();
                return new SPGroupCollection(site, this, assigned);
            }
        }
        public SPUserCollection SiteAdministrators { get { return new SPUserCollection(site, null, site.SiteUsersStore.Items.Where(u => u.IsSiteAdmin)); } }

        public SPUser CurrentUser
        {
            get
            {
                SPUserToken token = site.UserToken;
                if (token != null) { SPUser u = SiteUsers.Find(x => SPUserCollection.Same(x.LoginName, token.LoginName)); if (u != null) return u; }
                SPUser system = SiteUsers.Find(x => SPUserCollection.Same(x.LoginName, "SHAREPOINT\\system"));
                if (system == null) system = SiteUsers.AddItem(new SPUser(site.Store, 1073741823, "SHAREPOINT\\system", "", "System Account", ""));
                return system;
            }
        }

        /// <summary>Adds the login to the site users (kept for later calls) and returns it.</summary>
        public SPUser EnsureUser(string logonName)
        {
            if (string.IsNullOrEmpty(logonName)) throw new ArgumentNullException("logonName");
            SPUser user = SiteUsers.Find(u => SPUserCollection.Same(u.LoginName, logonName) || SPUserCollection.Same(u.Email, logonName));
            if (user != null) return user;
            string name = logonName.Contains("\\") ? logonName.Substring(logonName.LastIndexOf('\\') + 1) : logonName;
            if (name.Contains("|")) name = name.Substring(name.LastIndexOf('|') + 1);
            return SiteUsers.Add(logonName, "", name, "");
        }

        public SPRoleDefinitionCollection RoleDefinitions
        {
            get { return HasUniqueRoleDefinitions ? (roleDefinitions ?? (roleDefinitions = SPRoleDefinitionCollection.CreateDefaults(site))) : site.RoleDefinitionsStore; }
        }
        public bool HasUniqueRoleDefinitions { get { return roleDefinitions != null && !IsRootWeb; } }
        public SPWeb FirstUniqueRoleDefinitionWeb { get { return Ancestry().First(w => w.IsRootWeb || w.roleDefinitions != null); } }
        public SPWeb FirstUniqueAncestorWeb { get { return Ancestry().Skip(1).FirstOrDefault(w => w.HasUniqueRoleAssignments) ?? site.RootWeb; } }

        protected internal override SPSecurableObject ParentSecurable { get { return ParentWeb; } }
        internal override SPWeb OwningWeb { get { return this; } }

        public SPList GetList(string strUrl)
        {
            string path = strUrl;
            if (path.StartsWith("http://", StringComparison.OrdinalIgnoreCase) || path.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
                path = Uri.UnescapeDataString(new Uri(path).AbsolutePath);
            path = SPSite.NormalizePath(path);
            SPList found = site.RootWeb.DescendantsAndSelf().SelectMany(w => w.lists.Items)
                .Where(l => SPSite.PathStartsWith(path, l.RootFolder.ServerRelativeUrl))
                .OrderByDescending(l => l.RootFolder.ServerRelativeUrl.Length).FirstOrDefault();
            if (found == null) throw new System.IO.FileNotFoundException("The list " + strUrl + " could not be found.");
            return found;
        }

        public SPList GetListFromUrl(string pageUrl) { return GetList(pageUrl); }
        public SPList GetListFromWebPartPageUrl(string pageUrl) { return GetList(pageUrl); }

        string ToServerRelative(string url)
        {
            if (url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) || url.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
                return Uri.UnescapeDataString(new Uri(url).AbsolutePath);
            if (url.StartsWith("/")) return url;
            return (ServerRelativeUrl == "/" ? "" : ServerRelativeUrl) + "/" + url;
        }

        public SPFile GetFile(string strUrl)
        {
            string path = ToServerRelative(strUrl);
            foreach (SPList l in lists.Items)
            {
                SPFile f = l.FindFile(path);
                if (f != null) return f;
            }
            return new SPFile(this, path);
        }

        public SPFile GetFile(Guid uniqueId)
        {
            foreach (SPList l in lists.Items)
                foreach (SPListItem i in l.AllItems) if (i.UniqueId == uniqueId && i.File != null) return i.File;
            throw new System.IO.FileNotFoundException(uniqueId.ToString());
        }

        public SPFolder GetFolder(string strUrl)
        {
            string path = SPSite.NormalizePath(ToServerRelative(strUrl));
            if (string.Equals(path, ServerRelativeUrl, StringComparison.OrdinalIgnoreCase)) return rootFolder;
            foreach (SPList l in lists.Items)
            {
                SPFolder f = l.FindFolder(path);
                if (f != null) return f;
            }
            return new SPFolder(this, null, null, path) { ExistsFlag = false };
        }

        public SPFolder GetFolder(Guid uniqueId)
        {
            foreach (SPList l in lists.Items)
                if (l.RootFolder.UniqueId == uniqueId) return l.RootFolder;
            return null;
        }

        public SPListItem GetListItem(string strUrl)
        {
            SPFile f = GetFile(strUrl);
            return f.Exists ? f.Item : null;
        }

        public object GetFileOrFolderObject(string strUrl)
        {
            SPFile f = GetFile(strUrl);
            if (f.Exists) return f;
            return GetFolder(strUrl);
        }

        public SPFolderCollection Folders { get { return rootFolder.SubFolders; } }
        public SPFileCollection Files { get { return rootFolder.Files; } }

        public SPChangeToken CurrentChangeToken { get { return site.CurrentChangeToken; } }
        public SPChangeCollection GetChanges() { return GetChanges(new SPChangeQuery(true, true)); }
        public SPChangeCollection GetChanges(SPChangeToken changeToken) { return GetChanges(new SPChangeQuery(true, true) { ChangeTokenStart = changeToken }); }
        public SPChangeCollection GetChanges(SPChangeQuery query) { return SPChangeCollection.Select(site.ChangeLog, query, c => c.WebIdOrEmpty == ID); }

        public SPRecycleBinItemCollection RecycleBin { get { return new SPRecycleBinItemCollection(site.RecycleBin.Items.Where(i => i.WebId == ID)); } }
        public bool RecycleBinEnabled { get; set; }

        public SPListTemplateCollection ListTemplates { get { return SPListTemplateCollection.Defaults(); } }
        public SPWebTemplateCollection GetAvailableWebTemplates(uint lcid) { return new SPWebTemplateCollection(SPWebTemplateCollection.Defaults(lcid).Items.Concat(site.CustomWebTemplates)); }
        public SPWebTemplateCollection GetAvailableWebTemplates(uint lcid, bool doIncludeCrossLanguage) { return GetAvailableWebTemplates(lcid); }
        static readonly Dictionary<SPListTemplateType, string[]> SiteCatalogs = new Dictionary<SPListTemplateType, string[]> {
            { SPListTemplateType.WebPartCatalog, new[] { "Web Part Gallery", "wp" } }, { SPListTemplateType.MasterPageCatalog, new[] { "Master Page Gallery", "masterpage" } },
            { SPListTemplateType.ListTemplateCatalog, new[] { "List Template Gallery", "lt" } }, { SPListTemplateType.WebTemplateCatalog, new[] { "Site Template Gallery", "wt" } },
            { SPListTemplateType.SolutionCatalog, new[] { "Solution Gallery", "solutions" } }, { SPListTemplateType.ThemeCatalog, new[] { "Theme Gallery", "theme" } } };
        public SPList GetCatalog(SPListTemplateType typeCatalog)
        {
            SPList list = site.RootWeb.lists.Items.FirstOrDefault(l => l.BaseTemplate == typeCatalog);
            // Every site collection has its galleries: the first call for one creates it at the root web.
            string[] gallery;
            if (list == null && SiteCatalogs.TryGetValue(typeCatalog, out gallery)) list = site.RootWeb.Lists.Add(gallery[0], "", "_catalogs/" + gallery[1], typeCatalog);
            if (list == null) throw new System.IO.FileNotFoundException("Catalog " + typeCatalog + " not found.");
            return list;
        }

        public void Update() { }
        public void Delete() { if (ParentWeb != null) ParentWeb.webs.RemoveItem(this); site.RecordChange(new SPChangeWeb(SPChangeType.Delete, ID)); }
        public void Close() { }
        public void Dispose() { }
        public override string ToString() { return Url; }
    }

    public partial class SPWebCollection : SPStoreCollection<SPWeb>
    {
        readonly SPWeb parent;
        internal SPWebCollection(SPWeb parent) { this.parent = parent; }
        internal SPWebCollection(IEnumerable<SPWeb> webs) : base(webs) { }

        public SPWeb this[string strName]
        {
            get
            {
                SPWeb web = Find(w => Same(w.Name, strName) || Same(w.ServerRelativeUrl, strName) || Same(w.ServerRelativeUrl.TrimStart('/'), strName));
                if (web == null) throw new ArgumentException(strName);
                return web;
            }
        }
        public SPWeb this[Guid id] { get { return FindOrThrow(w => w.ID == id, id.ToString()); } }
        public string[] Names { get { return Items.Select(w => w.Name).ToArray(); } }
        public SPWebCollectionWebsInfo WebsInfo { get { return new SPWebCollectionWebsInfo(Items); } }

        public SPWeb Add(string strWebUrl) { return Add(strWebUrl, strWebUrl, "", 1033, "STS#0", false, false); }

        public SPWeb Add(string strWebUrl, string strTitle, string strDescription, uint nLCID, string strWebTemplate, bool useUniquePermissions, bool bConvertIfThere)
        {
            if (parent == null) throw new InvalidOperationException("Webs are added through SPWeb.Webs.");
            string url = strWebUrl.Trim('/');
            string path = (parent.ServerRelativeUrl == "/" ? "" : parent.ServerRelativeUrl) + "/" + url;
            var web = new SPWeb(parent.Site, parent, path, strTitle, strWebTemplate) { Description = strDescription, Language = nLCID, HasUniqueRoleAssignments = useUniquePermissions };
            AddItem(web);
            parent.Site.RecordChange(new SPChangeWeb(SPChangeType.Add, web.ID));
            return web;
        }

        public void Delete(string strWebUrl) { SPWeb w = this[strWebUrl]; w.Delete(); }
    }

    public partial class SPWebCollectionWebsInfo : List<SPWebInfo>
    {
        internal SPWebCollectionWebsInfo(IEnumerable<SPWeb> webs) : base(webs.Select(w => new SPWebInfo { Id = w.ID, Title = w.Title, ServerRelativeUrl = w.ServerRelativeUrl, Description = w.Description, LastItemModifiedDate = w.LastItemModifiedDate, Language = w.Language, WebTemplateId = w.WebTemplateId, Configuration = w.Configuration })) { }
    }

    public partial class SPWebInfo
    {
        public Guid Id { get; set; }
        public string Title { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Description { get; set; }
        public DateTime LastItemModifiedDate { get; set; }
        public uint Language { get; set; }
        public int WebTemplateId { get; set; }
        public short Configuration { get; set; }
    }

    /// <summary>Property bag of a web (string keys, string values).</summary>
    public partial class SPPropertyBag : System.Collections.Specialized.StringDictionary
    {
        public void Update() { }
    }
}
