// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): SPWeb, a web of a
// remote site reached through HttpRequestManager. Its values come from the site's SOAP web
// services (Webs, Lists, SiteData, UserGroup, Permissions .asmx), read when first asked for.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Xml;
using Microsoft.SharePoint.Client;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.SharePoint.Remoting.Schema;
using Pelvera.SharePoint.ObjectModel;

namespace Pelvera.SharePoint.Remoting
{
    public partial class SPWeb
    {
        private const string SoapNamespace = "http://schemas.microsoft.com/sharepoint/soap/";

        private SPRemoteCollection<SPList> lists;
        private SPRemoteCollection<SPWeb> webs;
        private SPRemoteCollection<SPField> fields;
        private SPRemoteCollection<SPContentType> contentTypes;
        private SPUserGroupCollection groups;
        private SharePointUserCollection allUsers;
        private List<SPRoleDefinition> roleDefinitions;
        private SiteUserGroup siteUserGroup;
        private string topSiteUrl;
        private XmlElement siteDataWeb;
        private XmlElement webData;

        internal SPWeb(HttpRequestManager requestManager, string url)
        {
            this.RequestManager = requestManager;
            this.Url = url.TrimEnd('/');
            this.Version = new SPVersion(null);
        }

        public HttpRequestManager RequestManager { get; private set; }

        public string Url { get; private set; }

        internal string ServerRelativeUrl
        {
            get
            {
                string path = new Uri(this.Url).AbsolutePath.TrimEnd('/');
                return path.Length == 0 ? "/" : Uri.UnescapeDataString(path);
            }
        }

        internal string Name
        {
            get
            {
                string path = this.ServerRelativeUrl.TrimEnd('/');
                return path.Substring(path.LastIndexOf('/') + 1);
            }
        }

        public string Title { get { return this.WebData.GetAttribute("Title"); } }
        public string Description { get { return this.WebData.GetAttribute("Description"); } }

        public SPVersion Version { get; private set; }

        /// <summary>The CSOM context this web was opened with, if any (the callers make one when it is null).</summary>
        public ClientContext ClientContext { get; internal set; }

        /// <summary>The URL of the site collection that holds this web.</summary>
        public string TopSiteUrl
        {
            get
            {
                if (this.topSiteUrl == null)
                {
                    var result = this.RequestManager.Soap(this.Url, "SiteData", "GetSiteUrl", HttpRequestManager.Param("Url", this.Url));
                    var response = (XmlElement)result.ParentNode;
                    var siteUrl = response.GetElementsByTagName("siteUrl", SoapNamespace);
                    this.topSiteUrl = siteUrl.Count > 0 && siteUrl[0].InnerText.Length > 0 ? siteUrl[0].InnerText.TrimEnd('/') : this.Url;
                }
                return this.topSiteUrl;
            }
        }

        internal bool IsRootWeb { get { return string.Equals(this.TopSiteUrl, this.Url, StringComparison.OrdinalIgnoreCase); } }

        /// <summary>The web's ID (strWebID of SiteData.asmx GetURLSegments for the web's URL).</summary>
        public Guid ID
        {
            get
            {
                var result = this.RequestManager.Soap(this.Url, "SiteData", "GetURLSegments", HttpRequestManager.Param("strURL", this.Url));
                var webId = ((XmlElement)result.ParentNode).GetElementsByTagName("strWebID", SoapNamespace);
                Guid id;
                return webId.Count > 0 && Guid.TryParse(webId[0].InnerText, out id) ? id : Guid.Empty;
            }
        }

        public bool HasUniqueSecurity
        {
            get { return !string.Equals(this.SiteDataValue("InheritedSecurity"), "true", StringComparison.OrdinalIgnoreCase); }
        }

        private string SiteDataValue(string name)
        {
            if (this.siteDataWeb == null)
            {
                var result = this.RequestManager.Soap(this.Url, "SiteData", "GetWeb", "");
                this.siteDataWeb = (XmlElement)result.ParentNode;
            }
            var values = this.siteDataWeb.GetElementsByTagName(name, SoapNamespace);
            return values.Count > 0 ? values[0].InnerText : "";
        }

        public SPRemoteCollection<SPList> Lists
        {
            get
            {
                if (this.lists == null)
                {
                    var result = this.RequestManager.Soap(this.Url, "Lists", "GetListCollection", "");
                    this.lists = new SPRemoteCollection<SPList>(Elements(result, "List").Select(e => new SPList(this, e)), l => l.Title);
                }
                return this.lists;
            }
        }

        public SPRemoteCollection<SPWeb> Webs
        {
            get
            {
                if (this.webs == null)
                {
                    var result = this.RequestManager.Soap(this.Url, "Webs", "GetWebCollection", "");
                    this.webs = new SPRemoteCollection<SPWeb>(Elements(result, "Web").Select(e => this.Child(e.GetAttribute("Url"))), w => w.Name);
                }
                return this.webs;
            }
        }

        public SPRemoteCollection<SPField> Fields
        {
            get
            {
                if (this.fields == null)
                {
                    var result = this.RequestManager.Soap(this.Url, "Webs", "GetColumns", "");
                    this.fields = new SPRemoteCollection<SPField>(Elements(result, "Field").Select(e => new SPField(e)), f => f.Name);
                }
                return this.fields;
            }
        }

        public SPRemoteCollection<SPContentType> ContentTypes
        {
            get
            {
                if (this.contentTypes == null)
                {
                    var result = this.RequestManager.Soap(this.Url, "Webs", "GetContentTypes", "");
                    this.contentTypes = new SPRemoteCollection<SPContentType>(Elements(result, "ContentType").Select(e => new SPContentType(e)), c => c.Name);
                }
                return this.contentTypes;
            }
        }

        /// <summary>The SharePoint groups of the web.</summary>
        public SPUserGroupCollection UserGroupCollection
        {
            get
            {
                if (this.groups == null)
                {
                    this.PrepareSiteGroups();
                }
                return this.groups;
            }
        }

        /// <summary>Every user of the web, including the users known only through groups.</summary>
        public SharePointUserCollection AllUsers
        {
            get
            {
                if (this.allUsers == null)
                {
                    var result = this.RequestManager.Soap(this.Url, "UserGroup", "GetAllUserCollectionFromWeb", "");
                    this.allUsers = new SharePointUserCollection(Elements(result, "User").Select(SharePointUser.FromXml));
                }
                return this.allUsers;
            }
        }

        /// <summary>The users and groups given permissions on the web, each with its permission levels.</summary>
        public SharePointUserCollection UserPermissions
        {
            get
            {
                var result = new SharePointUserCollection();
                var permissions = this.RequestManager.Soap(this.Url, "Permissions", "GetPermissionCollection", HttpRequestManager.Param("objectName", this.Title) + HttpRequestManager.Param("objectType", "Web"));
                foreach (var permission in Elements(permissions, "Permission"))
                {
                    bool isUser = string.Equals(permission.GetAttribute("MemberIsUser"), "True", StringComparison.OrdinalIgnoreCase);
                    SharePointUser member;
                    XmlElement roles;
                    if (isUser)
                    {
                        string login = permission.GetAttribute("UserLogin");
                        var user = this.AllUsers.Find(login);
                        member = new SharePointUser(permission.GetAttribute("MemberID"), user == null ? login : user.Name, login, user == null ? "" : user.Email);
                        roles = this.RequestManager.Soap(this.Url, "UserGroup", "GetRoleCollectionFromUser", HttpRequestManager.Param("userLoginName", login));
                    }
                    else
                    {
                        string name = permission.GetAttribute("GroupName");
                        member = new SharePointUser(permission.GetAttribute("MemberID"), name, name, "");
                        roles = this.RequestManager.Soap(this.Url, "UserGroup", "GetRoleCollectionFromGroup", HttpRequestManager.Param("groupName", name));
                    }
                    foreach (var role in Elements(roles, "Role"))
                    {
                        member.AssociatedRoles.Add(SPRoleDefinition.FromXml(role));
                    }
                    result.Add(member);
                }
                return result;
            }
        }

        /// <summary>The users and groups of the site collection (filled by LoadSiteUserGroupTable).</summary>
        public SiteUserGroup.UserGroupDataTable SiteUserGroup
        {
            get
            {
                if (this.siteUserGroup == null)
                {
                    // Read on first use when the caller has not prepared the table itself.
                    this.InitializeSiteUserGroupTable();
                    this.LoadSiteUserGroupTable(false);
                }
                return this.siteUserGroup.UserGroup;
            }
        }

        public void InitializeSiteUserGroupTable()
        {
            this.siteUserGroup = new SiteUserGroup();
        }

        /// <summary>Fills SiteUserGroup with the site collection's users, and its groups unless <paramref name="usersOnly"/>.</summary>
        public void LoadSiteUserGroupTable(bool usersOnly)
        {
            if (this.siteUserGroup == null)
            {
                this.InitializeSiteUserGroupTable();
            }
            var table = this.siteUserGroup.UserGroup;
            table.Clear();
            var users = this.RequestManager.Soap(this.Url, "UserGroup", "GetUserCollectionFromSite", "");
            foreach (var user in Elements(users, "User"))
            {
                table.AddUserGroupRow(user.GetAttribute("ID"), user.GetAttribute("Name"), user.GetAttribute("LoginName"), user.GetAttribute("Email"), false);
            }
            if (!usersOnly)
            {
                var groups = this.RequestManager.Soap(this.Url, "UserGroup", "GetGroupCollectionFromSite", "");
                foreach (var group in Elements(groups, "Group"))
                {
                    table.AddUserGroupRow(group.GetAttribute("ID"), group.GetAttribute("Name"), group.GetAttribute("Name"), "", true);
                }
            }
        }

        public void PrepareSiteGroups()
        {
            var result = this.RequestManager.Soap(this.Url, "UserGroup", "GetGroupCollectionFromWeb", "");
            var groups = new SPUserGroupCollection();
            foreach (var element in Elements(result, "Group"))
            {
                groups.Add(SPUserGroup.FromXml(element, this));
            }
            this.groups = groups;
        }

        public void PrepareRoleDefinitions()
        {
            var result = this.RequestManager.Soap(this.Url, "UserGroup", "GetRoleCollectionFromWeb", "");
            this.roleDefinitions = Elements(result, "Role").Select(SPRoleDefinition.FromXml).ToList();
        }

        /// <summary>The users of the group <paramref name="groupName"/> (the Farm Administrators group of a central administration site, for one).</summary>
        public SharePointUserCollection GetAssociateUsersFromGroup2007(string groupName)
        {
            var result = this.RequestManager.Soap(this.Url, "UserGroup", "GetUserCollectionFromGroup", HttpRequestManager.Param("groupName", groupName));
            return new SharePointUserCollection(Elements(result, "User").Select(SharePointUser.FromXml));
        }

        /// <summary>
        /// The ID of the user <paramref name="userName"/>, matched as <paramref name="queryType"/> says;
        /// "" with the reason in <paramref name="message"/> when the site knows no such user.
        /// </summary>
        public string QueryUserID(string userName, UserIDQueryType queryType, ref string message)
        {
            try
            {
                string method = queryType == UserIDQueryType.SPWebUsers ? "GetUserCollectionFromWeb" : "GetUserCollectionFromSite";
                var result = this.RequestManager.Soap(this.Url, "UserGroup", method, "");
                foreach (var user in Elements(result, "User"))
                {
                    if (UserMatches(user, userName, queryType))
                    {
                        message = "";
                        return user.GetAttribute("ID");
                    }
                }
                message = "The user '" + userName + "' was not found on " + this.Url + ".";
            }
            catch (Exception ex)
            {
                message = ex.Message;
            }
            return "";
        }

        private static bool UserMatches(XmlElement user, string userName, UserIDQueryType queryType)
        {
            string name = userName ?? "";
            string login = user.GetAttribute("LoginName");
            // A claims login name ends with the Windows account: i:0#.w|DOMAIN\user. A stored
            // profile's credential names the account after the domain alone (user).
            string account = login.Substring(login.LastIndexOf('|') + 1);
            bool accountName = string.Equals(account.Substring(account.LastIndexOf('\\') + 1), name, StringComparison.OrdinalIgnoreCase);
            switch (queryType)
            {
                case UserIDQueryType.UserName:
                    return string.Equals(user.GetAttribute("Name"), name, StringComparison.OrdinalIgnoreCase);
                case UserIDQueryType.NetbiosDomainAndUsername:
                    return string.Equals(account, name, StringComparison.OrdinalIgnoreCase) || string.Equals(login, name, StringComparison.OrdinalIgnoreCase) || accountName;
                default:
                    return string.Equals(login, name, StringComparison.OrdinalIgnoreCase) || accountName;
            }
        }

        /// <summary>The root web of the site collection that holds <paramref name="web"/>.</summary>
        public SPWeb GetRootWeb(SPWeb web)
        {
            var source = web ?? this;
            if (source.IsRootWeb)
            {
                return source;
            }
            var root = source.Child(source.TopSiteUrl);
            root.LoadWebProperties();
            return root;
        }

        /// <summary>The list templates of the web (Webs.asmx GetListTemplates).</summary>
        public List<ListTemplate> GetListTemplates()
        {
            var result = this.RequestManager.Soap(this.Url, "Webs", "GetListTemplates", "");
            return Elements(result, "ListTemplate").Select(e => new ListTemplate(e)).ToList();
        }

        /// <summary>Reports the sub webs and then the lists of this web to <paramref name="request"/>.</summary>
        public void GetWebInventory(ICollectInventoryRequest request)
        {
            this.GetSoapWebInventory(request);
        }

        public void GetSoapWebInventory(ICollectInventoryRequest request)
        {
            foreach (var web in this.Webs)
            {
                web.LoadWebProperties();
                request.OnCollect(new InventoryRequestResult(InventoryRequestResult.WebObject, web.Title, web.Url, web.ID.ToString("B"), 0, 0));
            }
            this.GetSoapListInventory(request, false);
        }

        /// <summary>Reports the lists of this web (document libraries only when <paramref name="librariesOnly"/>).</summary>
        public void GetListInventory(ICollectInventoryRequest request, bool librariesOnly)
        {
            this.GetSoapListInventory(request, librariesOnly);
        }

        public void GetSoapListInventory(ICollectInventoryRequest request, bool librariesOnly)
        {
            foreach (var list in this.Lists)
            {
                if (list.Hidden || (librariesOnly && list.BaseType != 1))
                {
                    continue;
                }
                request.OnCollect(new InventoryRequestResult(InventoryRequestResult.ListObject, list.Title, list.AbsoluteUrl, list.ID.ToString("B"), list.BaseTemplate, 0));
            }
        }

        /// <summary>
        /// What <paramref name="url"/> points at, below this web: the web itself (Unknown: the callers
        /// take the connected web's own URL as neither a site to refuse nor a list or folder), a list, a
        /// folder or a file. Returns the SPWeb, SPList, SPFolder or SPFile, or null with Invalid when nothing matches.
        /// </summary>
        public object GetRemoteObject(string url, ref RemoteObjectType objectType)
        {
            objectType = RemoteObjectType.Invalid;
            Uri uri = HttpRequestManager.ParseSiteUrl(url);
            string target = Uri.UnescapeDataString(uri.AbsolutePath).TrimEnd('/');
            if (string.Equals(target, this.ServerRelativeUrl.TrimEnd('/'), StringComparison.OrdinalIgnoreCase))
            {
                objectType = RemoteObjectType.Unknown;
                return this;
            }
            var list = this.GetList(target);
            if (list != null)
            {
                string root = list.OriginalServerRelativeUrl.TrimEnd('/');
                if (string.Equals(root, target, StringComparison.OrdinalIgnoreCase) || target.StartsWith(root + "/Forms/", StringComparison.OrdinalIgnoreCase))
                {
                    objectType = RemoteObjectType.List;
                    return list;
                }
            }
            var folder = this.GetFolder(url);
            if (folder.Exists)
            {
                objectType = RemoteObjectType.Folder;
                return folder;
            }
            var file = this.GetFile(url);
            if (file != null)
            {
                objectType = RemoteObjectType.File;
                return file;
            }
            return null;
        }

        /// <summary>The list whose root folder holds <paramref name="path"/> (a server-relative path or a URL), or null.</summary>
        public SPList GetList(string path)
        {
            string target = ServerRelativePath(path);
            return this.Lists
                .Where(l => string.Equals(target, l.OriginalServerRelativeUrl.TrimEnd('/'), StringComparison.OrdinalIgnoreCase) || target.StartsWith(l.OriginalServerRelativeUrl.TrimEnd('/') + "/", StringComparison.OrdinalIgnoreCase))
                .OrderByDescending(l => l.OriginalServerRelativeUrl.Length)
                .FirstOrDefault();
        }

        public SPFolder GetFolder(string url)
        {
            return new SPFolder(this, this.AbsoluteUrl(url));
        }

        /// <summary>The file at <paramref name="url"/>, or null when the site has none there.</summary>
        public SPFile GetFile(string url)
        {
            var file = new SPFile(this, this.AbsoluteUrl(url));
            return file.Exists ? file : null;
        }

        internal string AbsoluteUrl(string url)
        {
            Uri uri;
            if (TryParseHttpUrl(url, out uri))
            {
                return uri.AbsoluteUri.TrimEnd('/');
            }
            return new Uri(new Uri(this.Url + "/"), url).AbsoluteUri.TrimEnd('/');
        }

        internal static string ServerRelativePath(string path)
        {
            Uri uri;
            if (TryParseHttpUrl(path, out uri))
            {
                return Uri.UnescapeDataString(uri.AbsolutePath).TrimEnd('/');
            }
            return (path ?? "").TrimEnd('/');
        }

        // Only http(s) addresses count as absolute: elsewhere "/sites/a" would parse as a file URI.
        internal static bool TryParseHttpUrl(string url, out Uri uri)
        {
            return Uri.TryCreate(url, UriKind.Absolute, out uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
        }

        internal SPWeb Child(string url)
        {
            var web = new SPWeb(this.RequestManager, url);
            web.Version = this.Version;
            web.topSiteUrl = this.topSiteUrl;
            return web;
        }

        /// <summary>Reads the web's title and description, its version from the answer's headers and, from 2010 on, its client context's web.</summary>
        internal void LoadWebProperties()
        {
            WebHeaderCollection headers;
            var result = this.RequestManager.Soap(this.Url, "Webs", "GetWeb", HttpRequestManager.Param("webUrl", this.Url), out headers);
            this.webData = Elements(result, "Web").FirstOrDefault() ?? result;
            this.Version = new SPVersion(headers == null ? null : headers["MicrosoftSharePointTeamServices"]);
            // SharePoint 2010 and later also answer the client object model.
            if (this.ClientContext == null && this.Version.Major >= 14)
            {
                this.ClientContext = this.RequestManager.CreateClientContext(this.Url);
                // The callers read the context's web (its Created and SiteGroups) without loading it.
                this.ClientContext.Load(this.ClientContext.Web, w => w.Created, w => w.SiteGroups);
                this.ClientContext.ExecuteQuery();
            }
        }

        private XmlElement WebData
        {
            get
            {
                if (this.webData == null)
                {
                    this.LoadWebProperties();
                }
                return this.webData;
            }
        }

        internal static IEnumerable<XmlElement> Elements(XmlElement parent, string localName)
        {
            return parent.GetElementsByTagName("*").OfType<XmlElement>().Where(e => e.LocalName == localName);
        }

        public override string ToString()
        {
            return this.Url;
        }
    }

    /// <summary>A field (site column) as Webs.asmx GetColumns describes it.</summary>
    public partial class SPField
    {
        internal SPField(XmlElement field)
        {
            this.Title = field.GetAttribute("DisplayName");
            this.Type = field.GetAttribute("Type");
            this.Name = field.GetAttribute("Name");
        }

        internal string Name { get; private set; }
        public string Title { get; private set; }
        public string Type { get; private set; }
    }

    /// <summary>A content type as Webs.asmx GetContentTypes describes it.</summary>
    public partial class SPContentType
    {
        internal SPContentType(XmlElement contentType)
        {
            this.Name = contentType.GetAttribute("Name");
        }

        internal string Name { get; private set; }
    }

    /// <summary>A list template as Webs.asmx GetListTemplates describes it.</summary>
    public partial class ListTemplate
    {
        internal ListTemplate(XmlElement template)
        {
            this.TemplateDisplayName = template.GetAttribute("DisplayName");
            this.TemplateBaseType = template.GetAttribute("BaseType");
        }

        public string TemplateDisplayName { get; private set; }
        /// <summary>The template's base type number as text ("1" for a document library).</summary>
        public string TemplateBaseType { get; private set; }
    }

    /// <summary>A read-only collection of remote objects, indexed by position or by name.</summary>
    public partial class SPRemoteCollection<T> : IEnumerable<T>
    {
        private readonly List<T> items;
        private readonly Func<T, string> nameOf;

        internal SPRemoteCollection(IEnumerable<T> items, Func<T, string> nameOf)
        {
            this.items = items.ToList();
            this.nameOf = nameOf;
        }

        public int Count { get { return this.items.Count; } }

        public T this[string name]
        {
            get
            {
                var found = this.items.FirstOrDefault(i => string.Equals(this.nameOf(i), name, StringComparison.OrdinalIgnoreCase));
                if (found == null)
                {
                    throw new ArgumentException("No item is named '" + name + "'.", "name");
                }
                return found;
            }
        }

        public IEnumerator<T> GetEnumerator()
        {
            return this.items.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }
}
