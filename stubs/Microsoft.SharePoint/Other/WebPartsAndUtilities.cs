// Stand-in for SharePoint's server object model: web part managers (Microsoft.SharePoint.WebPartPages),
// utilities (Microsoft.SharePoint.Utilities), SPSecurity, and the audit-log trimming callout of
// Microsoft.Office.Policy (Microsoft.Office.RecordsManagement.Reporting).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI.WebControls.WebParts;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebPartPages;

namespace Microsoft.SharePoint.WebPartPages
{
    /// <summary>Web parts of one page; the parts are kept with the page file.</summary>
    public partial class SPLimitedWebPartManager : IDisposable
    {
        readonly List<WebPart> parts;
        internal SPLimitedWebPartManager(List<WebPart> parts, PersonalizationScope scope) { this.parts = parts; Scope = scope; }
        public PersonalizationScope Scope { get; private set; }
        public SPLimitedWebPartCollection WebParts { get { return new SPLimitedWebPartCollection(parts); } }
        public SPWeb Web { get; internal set; }
        public void AddWebPart(WebPart webPart, string zoneId, int zoneIndex) { parts.Add(webPart); }
        public void DeleteWebPart(WebPart webPart) { parts.Remove(webPart); }
        public void SaveChanges(WebPart webPart) { }
        public string GetZoneID(WebPart webPart) { return webPart.Zone == null ? "Main" : webPart.Zone.ID; }
        public void Dispose() { }
    }

    public partial class SPLimitedWebPartCollection : SPStoreCollection<WebPart>
    {
        internal SPLimitedWebPartCollection(IEnumerable<WebPart> items) : base(items) { }
        public WebPart this[string storageKey] { get { return Find(w => w.ID == storageKey); } }
        public WebPart this[Guid storageKey] { get { return Find(w => w.ID == "g_" + storageKey.ToString().Replace('-', '_')); } }
    }
}

namespace Microsoft.SharePoint
{
    public partial class SPFile
    {
        internal readonly List<WebPart> WebPartStore = new List<WebPart>();
        public SPLimitedWebPartManager GetLimitedWebPartManager(PersonalizationScope scope) { return new SPLimitedWebPartManager(WebPartStore, scope) { Web = Web }; }
    }

    public partial class SPWeb
    {
        public SPLimitedWebPartManager GetLimitedWebPartManager(string fullOrRelativeUrl, PersonalizationScope scope)
        {
            SPFile file = GetFile(fullOrRelativeUrl);
            if (!file.Exists) throw new FileNotFoundException(fullOrRelativeUrl);
            return file.GetLimitedWebPartManager(scope);
        }
    }

    public static partial class SPSecurity
    {
        public delegate void CodeToRunElevated();
        /// <summary>Runs the code at once: the stand-in does no security trimming.</summary>
        public static void RunWithElevatedPrivileges(CodeToRunElevated secureCode) { secureCode(); }
        public static bool CatchAccessDeniedException { get; set; }
    }
}

namespace Microsoft.SharePoint.Utilities
{
    public static partial class SPUtility
    {
        public static string GetGenericSetupPath(string subdir)
        {
            string root = Environment.GetEnvironmentVariable("SPSTUB_HIVE") ?? Path.Combine(Path.GetTempPath(), "SharePointHive");
            return string.IsNullOrEmpty(subdir) ? root : Path.Combine(root, subdir);
        }
        public static string GetVersionedGenericSetupPath(string subdir, int compatibilityLevel) { return GetGenericSetupPath(subdir); }
        /// <summary>Resolves $Resources:file,key; strings: the stand-in has no resource files and gives the key back.</summary>
        public static string GetLocalizedString(string source, string defaultResourceFile, uint language)
        {
            if (source == null || !source.StartsWith("$Resources:", StringComparison.OrdinalIgnoreCase)) return source;
            string key = source.Substring("$Resources:".Length).TrimEnd(';');
            return key.Contains(",") ? key.Substring(key.IndexOf(',') + 1) : key;
        }
        public static string FormatSize(long size)
        {
            if (size < 1024) return "< 1 KB";
            if (size < 1024L * 1024) return (size / 1024.0).ToString("0.#", CultureInfo.CurrentCulture) + " KB";
            if (size < 1024L * 1024 * 1024) return (size / 1048576.0).ToString("0.#", CultureInfo.CurrentCulture) + " MB";
            return (size / 1073741824.0).ToString("0.##", CultureInfo.CurrentCulture) + " GB";
        }
        public static string GetFullUrl(SPSite site, string webUrl)
        {
            if (webUrl.StartsWith("http", StringComparison.OrdinalIgnoreCase)) return webUrl;
            return new Uri(site.Url).GetLeftPart(UriPartial.Authority) + (webUrl.StartsWith("/") ? webUrl : "/" + webUrl);
        }
        public static string ConcatUrls(string firstPart, string secondPart) { return SPUrlUtility.CombineUrl(firstPart, secondPart); }
        public static bool StsCompareStrings(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
        public static DateTime CreateDateTimeFromISO8601DateTimeString(string strDateTime) { return DateTime.Parse(strDateTime, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind); }
        public static string CreateISO8601DateTimeFromSystemDateTime(DateTime dtValue) { return dtValue.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture); }
        public static SPPrincipalInfo ResolvePrincipal(SPWeb web, string input, SPPrincipalType scopes, SPPrincipalSource sources, SPUserCollection usersContainer, bool inputIsEmailOnly)
        {
            SPUser u = web.SiteUsers.GetByLoginNameNoThrow(input);
            return u == null ? null : new SPPrincipalInfo { LoginName = u.LoginName, DisplayName = u.Name, Email = u.Email, PrincipalId = u.ID, PrincipalType = SPPrincipalType.User };
        }
    }

    [Flags]
    public enum SPPrincipalSource { None = 0, UserInfoList = 1, Windows = 2, MembershipProvider = 4, RoleProvider = 8, All = 15 }

    public partial class SPPrincipalInfo
    {
        public string LoginName { get; set; }
        public string DisplayName { get; set; }
        public string Email { get; set; }
        public int PrincipalId { get; set; }
        public SPPrincipalType PrincipalType { get; set; }
        public string Department { get; set; }
        public string JobTitle { get; set; }
        public string SIPAddress { get; set; }
        public bool IsSharePointGroup { get { return PrincipalType == SPPrincipalType.SharePointGroup; } }
    }

    public static partial class SPEncode
    {
        public static string HtmlEncode(string keyword) { return HttpUtility.HtmlEncode(keyword); }
        public static string HtmlDecode(string keyword) { return HttpUtility.HtmlDecode(keyword); }
        public static string UrlEncode(string keyword) { return HttpUtility.UrlEncode(keyword); }
        public static string UrlDecodeAsUrl(string url) { return HttpUtility.UrlDecode(url); }
        public static string UrlEncodeAsUrl(string url) { return HttpUtility.UrlPathEncode(url); }
        public static string ScriptEncode(string keyword) { return HttpUtility.JavaScriptStringEncode(keyword); }
        public static string HtmlEncodePreserveSpaces(string keyword) { return HtmlEncode(keyword).Replace(" ", "&nbsp;"); }
    }

    public static partial class SPUrlUtility
    {
        public static string CombineUrl(string baseUrlPath, string additionalNodes)
        {
            if (string.IsNullOrEmpty(baseUrlPath)) return additionalNodes;
            if (string.IsNullOrEmpty(additionalNodes)) return baseUrlPath;
            return baseUrlPath.TrimEnd('/') + "/" + additionalNodes.TrimStart('/');
        }
        public static bool IsUrlFull(string url) { return url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) || url.StartsWith("https://", StringComparison.OrdinalIgnoreCase); }
        public static bool IsUrlRelative(string url) { return !IsUrlFull(url) && !url.StartsWith("/"); }
    }
}

namespace Microsoft.Office.RecordsManagement.Reporting
{
    /// <summary>Where a site collection's audit-log trimming reports go (kept in the root web's property bag).</summary>
    public static partial class AuditLogTrimmingReportCallout
    {
        const string Key = "_auditlogreportstoragelocation";
        public static void SetAuditReportStorageLocation(SPSite site, string url) { site.RootWeb.AllProperties[Key] = url; site.RootWeb.Update(); }
        public static string GetAuditReportStorageLocationUrl(SPSite site) { return site.RootWeb.AllProperties[Key] as string ?? ""; }
        public static string GetAuditReportStorageLocation(SPSite site) { return GetAuditReportStorageLocationUrl(site); }
    }
}
