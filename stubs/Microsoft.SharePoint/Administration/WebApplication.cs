// Stand-in for SharePoint's server object model (Microsoft.SharePoint.Administration): the web
// service, web applications, their zones/alternate URLs, content databases and managed paths.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Microsoft.SharePoint.Administration
{
    public enum SPUrlZone { Default = 0, Intranet = 1, Internet = 2, Custom = 3, Extranet = 4 }

    public partial class SPWebService : SPService
    {
        internal SPWebService(SPFarm farm) : base("", farm)
        {
            WebApplications = new SPWebApplicationCollection(this);
            QuotaTemplates = new SPQuotaTemplateCollection();
        }
        public SPWebService() : this(null) { }

        /// <summary>The content web service of the local farm.</summary>
        public static SPWebService ContentService { get { return SPFarm.Local.ContentService; } }
        public static SPWebService AdministrationService { get { return SPFarm.Local.AdministrationService; } }

        public SPWebApplicationCollection WebApplications { get; private set; }
        public SPQuotaTemplateCollection QuotaTemplates { get; private set; }
    }

    public partial class SPFarm
    {
        SPWebService administrationService;
        public SPWebService AdministrationService
        {
            get
            {
                if (administrationService == null)
                {
                    administrationService = new SPWebService(this) { Name = "WSS_Administration" };
                    if (AdministrationWebApplication != null) administrationService.WebApplications.AddItem(AdministrationWebApplication);
                }
                return administrationService;
            }
        }
    }

    public partial class SPWebServiceCollection : Microsoft.SharePoint.SPTypedCollection<SPWebService>
    {
        public SPWebServiceCollection(SPFarm farm) : base(new[] { farm.ContentService, farm.AdministrationService }) { }
    }

    public partial class SPWebApplicationCollection : Microsoft.SharePoint.SPTypedCollection<SPWebApplication>
    {
        readonly SPWebService service;
        internal SPWebApplicationCollection(SPWebService service) { this.service = service; }
        public SPWebApplication this[string name] { get { return Find(a => Same(a.Name, name)); } }
        public SPWebApplication this[Guid id] { get { return Find(a => a.Id == id); } }
        /// <summary>Adds a web application to the farm (stand-in helper for tests and the farm loader).</summary>
        public SPWebApplication Add(SPWebApplication app) { app.WebService = service; app.Parent = service; return AddItem(app); }
    }

    public partial class SPAlternateUrl
    {
        public SPAlternateUrl(Uri uri, SPUrlZone zone) { Uri = uri; UrlZone = zone; }
        public SPAlternateUrl(string url, SPUrlZone zone) : this(new Uri(url), zone) { }
        public Uri Uri { get; private set; }
        public string IncomingUrl { get { return Uri.GetLeftPart(UriPartial.Authority); } }
        public string PublicUrl { get { return IncomingUrl; } }
        public SPUrlZone UrlZone { get; private set; }
        public SPWebApplication WebApplication { get; internal set; }
    }

    public partial class SPAlternateUrlCollection : Microsoft.SharePoint.SPTypedCollection<SPAlternateUrl>
    {
        readonly SPWebApplication app;
        internal SPAlternateUrlCollection(SPWebApplication app) { this.app = app; }
        public SPAlternateUrl this[string incomingUrl] { get { return Find(u => Same(u.IncomingUrl, incomingUrl.TrimEnd('/'))); } }
        public SPAlternateUrl this[Uri uri] { get { return Find(u => Same(u.IncomingUrl, uri.GetLeftPart(UriPartial.Authority))); } }
        public SPAlternateUrl GetResponseUrl(SPUrlZone zone) { return Find(u => u.UrlZone == zone); }
        public SPAlternateUrl GetResponseUrl(SPUrlZone zone, bool fallback) { return GetResponseUrl(zone) ?? (fallback ? GetResponseUrl(SPUrlZone.Default) : null); }
        public SPAlternateUrl Add(SPAlternateUrl url) { url.WebApplication = app; return AddItem(url); }
        public void Update() { }
    }

    public enum SPPrefixType { Explicit = 0, WildcardInclusion = 1 }

    public partial class SPPrefix
    {
        public SPPrefix(string name, SPPrefixType type) { Name = name; PrefixType = type; }
        public string Name { get; private set; }
        public SPPrefixType PrefixType { get; private set; }
    }

    public partial class SPPrefixCollection : Microsoft.SharePoint.SPTypedCollection<SPPrefix>
    {
        public SPPrefix this[string name] { get { return Find(p => Same(p.Name, name)); } }
        public bool Contains(string name) { return this[name] != null; }
        public SPPrefix Add(string name, SPPrefixType type) { return AddItem(new SPPrefix(name, type)); }
    }

    public enum SPIdentityType { LocalSystem = 0, LocalService = 1, NetworkService = 2, SpecificUser = 3 }
    public enum IdentityType { LocalSystem = 0, LocalService = 1, NetworkService = 2, SpecificUser = 3 }

    public partial class SPProcessIdentity : SPPersistedObject
    {
        public string Username { get; set; }
        public IdentityType CurrentIdentityType { get; set; }
    }

    public partial class SPApplicationPool : SPProcessIdentity
    {
        public SPApplicationPool() { }
        public SPApplicationPool(string name) { Name = name; }
    }

    public partial class SPIisSettings
    {
        public SPIisSettings()
        {
            ServerBindings = new List<SPServerBinding>(); SecureBindings = new List<SPSecureBinding>();
            AuthenticationMode = System.Web.Configuration.AuthenticationMode.Windows; UseWindowsIntegratedAuthentication = true; EnableClientIntegration = true; UseClaimsAuthentication = true;
        }

        /// <summary>IIS settings of a zone answering on <paramref name="url"/>: its binding and virtual directory.</summary>
        public SPIisSettings(string serverComment, Uri url) : this()
        {
            ServerComment = serverComment;
            Path = new System.IO.DirectoryInfo(@"C:\inetpub\wwwroot\wss\VirtualDirectories\" + url.Host + url.Port);
            if (url.Scheme == Uri.UriSchemeHttps) SecureBindings.Add(new SPSecureBinding { HostHeader = url.Host, Port = url.Port });
            else ServerBindings.Add(new SPServerBinding { HostHeader = url.Host, Port = url.Port });
        }
        public string ServerComment { get; set; }
        public System.IO.DirectoryInfo Path { get; set; }
        public bool AllowAnonymous { get; set; }
        public bool EnableClientIntegration { get; set; }
        public bool UseClaimsAuthentication { get; set; }
        public bool UseBasicAuthentication { get; set; }
        public bool UseWindowsIntegratedAuthentication { get; set; }
        public bool DisableKerberos { get; set; }
        public System.Web.Configuration.AuthenticationMode AuthenticationMode { get; set; }
        public List<SPServerBinding> ServerBindings { get; private set; }
        public List<SPSecureBinding> SecureBindings { get; private set; }
        public int PreferredInstanceId { get; set; }
    }

    public partial class SPServerBinding { public string HostHeader { get; set; } public int Port { get; set; } }
    public partial class SPSecureBinding { public string HostHeader { get; set; } public int Port { get; set; } }

    public partial class SPWebApplication : SPPersistedObject
    {
        readonly Dictionary<SPUrlZone, SPIisSettings> iisSettings = new Dictionary<SPUrlZone, SPIisSettings>();

        public SPWebApplication()
        {
            Sites = new SPSiteCollection(this);
            ContentDatabases = new SPContentDatabaseCollection(this);
            AlternateUrls = new SPAlternateUrlCollection(this);
            Prefixes = new SPPrefixCollection();
            Features = new Microsoft.SharePoint.SPFeatureCollection(null);
            JobDefinitions = new SPJobDefinitionCollection();
            ApplicationPool = new SPApplicationPool("SharePoint - 80");
            BlockedFileExtensions = new Collection<string>();
            Prefixes.Add("", SPPrefixType.Explicit);
            Prefixes.Add("sites", SPPrefixType.WildcardInclusion);
        }

        /// <summary>Creates a web application answering on <paramref name="url"/> in the default zone.</summary>
        public SPWebApplication(string name, string url) : this()
        {
            Name = name;
            AlternateUrls.Add(new SPAlternateUrl(url, SPUrlZone.Default));
            IisSettings[SPUrlZone.Default] = new SPIisSettings(name, new Uri(url));
        }

        public SPWebService WebService { get; internal set; }
        public SPSiteCollection Sites { get; private set; }
        public SPContentDatabaseCollection ContentDatabases { get; private set; }
        public SPAlternateUrlCollection AlternateUrls { get; private set; }
        public SPPrefixCollection Prefixes { get; private set; }
        public Microsoft.SharePoint.SPFeatureCollection Features { get; private set; }
        public SPJobDefinitionCollection JobDefinitions { get; private set; }
        public SPApplicationPool ApplicationPool { get; set; }
        public Collection<string> BlockedFileExtensions { get; private set; }
        public Dictionary<SPUrlZone, SPIisSettings> IisSettings { get { return iisSettings; } }
        public virtual bool IsAdministrationWebApplication { get { return false; } }

        public Uri GetResponseUri(SPUrlZone zone)
        {
            SPAlternateUrl url = AlternateUrls.GetResponseUrl(zone, true);
            return url == null ? null : url.Uri;
        }

        public Uri GetResponseUri(SPUrlZone zone, string path)
        {
            Uri root = GetResponseUri(zone);
            return root == null ? null : new Uri(root, path);
        }

        /// <summary>Finds the web application that answers on the URL's scheme, host and port, or null when none does.</summary>
        public static SPWebApplication Lookup(Uri requestUri) { return FindByUrl(requestUri); }

        internal static SPWebApplication FindByUrl(Uri requestUri)
        {
            if (requestUri == null) return null;
            string authority = requestUri.GetLeftPart(UriPartial.Authority);
            foreach (SPWebApplication app in SPFarm.Local.AllWebApplications())
                foreach (SPAlternateUrl alt in app.AlternateUrls)
                    if (string.Equals(alt.IncomingUrl, authority, StringComparison.OrdinalIgnoreCase)) return app;
            return null;
        }

        internal SPUrlZone ZoneOf(Uri requestUri)
        {
            string authority = requestUri.GetLeftPart(UriPartial.Authority);
            SPAlternateUrl alt = AlternateUrls.Find(a => string.Equals(a.IncomingUrl, authority, StringComparison.OrdinalIgnoreCase));
            return alt == null ? SPUrlZone.Default : alt.UrlZone;
        }
    }

    public partial class SPAdministrationWebApplication : SPWebApplication
    {
        public SPAdministrationWebApplication() { }
        public SPAdministrationWebApplication(string name, string url) : base(name, url) { }
        public static SPAdministrationWebApplication Local { get { return SPFarm.Local.AdministrationWebApplication; } }
        public override bool IsAdministrationWebApplication { get { return true; } }
    }

    public partial class SPDatabase : SPPersistedObject
    {
        public string Server { get; set; }
        public string DatabaseConnectionString
        {
            get { return connectionString ?? ContentDatabaseStore.ConnectionString(Name) ?? ("Data Source=" + (Server ?? ".") + ";Initial Catalog=" + Name + ";Integrated Security=True"); }
            set { connectionString = value; }
        }
        string connectionString;
        public ulong DiskSizeRequired { get; set; }
        public SPServer ServiceInstance { get; set; }
    }

    public partial class SPContentDatabase : SPDatabase
    {
        public SPContentDatabase() { Sites = new SPSiteCollection(null); MaximumSiteCount = 5000; WarningSiteCount = 2000; }
        public SPContentDatabase(string name, SPWebApplication app) : this() { Name = name; WebApplication = app; Parent = app; }
        public SPWebApplication WebApplication { get; set; }
        public SPSiteCollection Sites { get; private set; }
        public int CurrentSiteCount { get { return Sites.Count; } }
        public int MaximumSiteCount { get; set; }
        public int WarningSiteCount { get; set; }
        public bool IsReadOnly { get; set; }
    }

    public partial class SPContentDatabaseCollection : Microsoft.SharePoint.SPTypedCollection<SPContentDatabase>
    {
        readonly SPWebApplication app;
        internal SPContentDatabaseCollection(SPWebApplication app) { this.app = app; }
        public SPContentDatabase this[Guid id] { get { return Find(d => d.Id == id); } }
        public SPContentDatabase this[string name] { get { return Find(d => Same(d.Name, name)); } }
        public SPContentDatabase Add(SPContentDatabase db) { db.WebApplication = app; db.Parent = app; return AddItem(db); }
        public SPContentDatabase Add(string server, string name) { return Add(new SPContentDatabase(name, app) { Server = server }); }
    }

    public partial class SPQuotaTemplate
    {
        public SPQuotaTemplate() { }
        public string Name { get; set; }
        public ushort QuotaID { get; set; }
        public long StorageMaximumLevel { get; set; }
        public long StorageWarningLevel { get; set; }
        public double UserCodeMaximumLevel { get; set; }
        public double UserCodeWarningLevel { get; set; }
    }

    public partial class SPQuotaTemplateCollection : Microsoft.SharePoint.SPTypedCollection<SPQuotaTemplate>
    {
        public SPQuotaTemplate this[string name] { get { return Find(q => Same(q.Name, name)); } }
        /// <summary>Adds a template, giving it the next quota id (0 stands for no template).</summary>
        public SPQuotaTemplate Add(SPQuotaTemplate q) { q.QuotaID = (ushort)(Count + 1); return AddItem(q); }
    }

    public partial class SPQuota
    {
        public SPQuota() { }
        public ushort QuotaID { get; set; }
        public long StorageMaximumLevel { get; set; }
        public long StorageWarningLevel { get; set; }
        public double UserCodeMaximumLevel { get; set; }
        public double UserCodeWarningLevel { get; set; }
        public int InvitedUserMaximumLevel { get; set; }
    }
}
