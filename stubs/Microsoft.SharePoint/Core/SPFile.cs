// Stand-in for SharePoint's server object model (Microsoft.SharePoint.SPFolder, SPFile, their
// collections, versions and attachments): document storage of the in-memory farm. A file is the
// file half of a library item; its bytes and versions are kept in memory.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Microsoft.SharePoint
{
    public partial class SPFolder
    {
        readonly SPWeb web;
        readonly SPList list;
        readonly SPListItem item;
        internal bool ExistsFlag = true;

        internal SPFolder(SPWeb web, SPList list, SPListItem item, string serverRelativeUrl)
        {
            this.web = web; this.list = list; this.item = item;
            ServerRelativeUrl = SPSite.NormalizePath(serverRelativeUrl);
            UniqueId = item != null ? item.UniqueId : Guid.NewGuid();
            Properties = new System.Collections.Hashtable();
        }

        public string ServerRelativeUrl { get; private set; }
        public string Name { get { return ServerRelativeUrl.Substring(ServerRelativeUrl.LastIndexOf('/') + 1); } }
        public string Url
        {
            get
            {
                string webPath = web.ServerRelativeUrl == "/" ? "" : web.ServerRelativeUrl;
                return ServerRelativeUrl.StartsWith(webPath + "/", StringComparison.OrdinalIgnoreCase) ? ServerRelativeUrl.Substring(webPath.Length + 1) : "";
            }
        }
        public Guid UniqueId { get; private set; }
        public bool Exists { get { return ExistsFlag; } }
        public SPListItem Item { get { return item; } }
        public Guid ParentListId { get { return list == null ? Guid.Empty : list.ID; } }
        public SPWeb ParentWeb { get { return web; } }
        public string WelcomePage { get; set; }
        public System.Collections.Hashtable Properties { get; private set; }
        public SPContentTypeId[] ContentTypeOrder { get { return list == null ? new SPContentTypeId[0] : list.ContentTypes.Items.Select(c => c.Id).ToArray(); } }
        public SPFolder ParentFolder
        {
            get
            {
                int cut = ServerRelativeUrl.LastIndexOf('/');
                return cut <= 0 ? web.Site.RootWeb.RootFolder : web.GetFolder(ServerRelativeUrl.Substring(0, cut));
            }
        }
        public int ItemCount { get { return list == null ? 0 : list.Store.Count(i => string.Equals(i.FolderUrl, ServerRelativeUrl, StringComparison.OrdinalIgnoreCase)); } }

        public SPFileCollection Files
        {
            get
            {
                IEnumerable<SPFile> files = list == null ? Enumerable.Empty<SPFile>()
                    : list.Store.Where(i => i.FileCore != null && string.Equals(i.FolderUrl, ServerRelativeUrl, StringComparison.OrdinalIgnoreCase)).Select(i => i.FileCore);
                return new SPFileCollection(this, files);
            }
        }

        public SPFolderCollection SubFolders
        {
            get
            {
                IEnumerable<SPFolder> folders;
                if (list == null && string.Equals(ServerRelativeUrl, web.ServerRelativeUrl, StringComparison.OrdinalIgnoreCase))
                    folders = web.Lists.Items.Select(l => l.RootFolder);
                else if (list == null) folders = Enumerable.Empty<SPFolder>();
                else folders = list.Store.Where(i => i.FolderCore != null && string.Equals(i.FolderUrl, ServerRelativeUrl, StringComparison.OrdinalIgnoreCase)).Select(i => i.FolderCore);
                return new SPFolderCollection(this, folders);
            }
        }

        internal SPList List { get { return list; } }
        public SPFolder Move(string strNewUrl) { return this; }
        public void Update() { }
        public void Delete() { if (item != null) item.Delete(); }
        public Guid Recycle() { return item != null ? item.Recycle() : Guid.Empty; }
        public override string ToString() { return Url; }
    }

    public partial class SPFolderCollection : SPStoreCollection<SPFolder>
    {
        readonly SPFolder parent;
        internal SPFolderCollection(SPFolder parent, IEnumerable<SPFolder> folders) : base(folders) { this.parent = parent; }
        public SPFolder this[string urlOfFolder] { get { return FindOrThrow(f => Same(f.Name, urlOfFolder) || Same(f.Url, urlOfFolder) || Same(f.ServerRelativeUrl, urlOfFolder), urlOfFolder); } }
        public SPFolder Folder { get { return parent; } }
        public SPFolder Add(string strUrl)
        {
            if (parent.List == null) throw new InvalidOperationException("Folders are added inside a list.");
            string name = strUrl.TrimEnd('/'); name = name.Substring(name.LastIndexOf('/') + 1);
            SPListItem item = parent.List.NewItem(SPFileSystemObjectType.Folder, parent.ServerRelativeUrl, name, false);
            item.Values["Title"] = name;
            item.Update();
            return item.Folder;
        }
    }

    public enum SPCheckOutStatus { None = 0, ShortTerm = 1, LongTerm = 2, LongTermOffline = 3 }

    public partial class SPFile
    {
        readonly SPListItem item;
        readonly SPWeb web;
        readonly string missingUrl;
        internal byte[] Content = new byte[0];
        internal readonly List<SPFileVersion> VersionStore = new List<SPFileVersion>();

        internal SPFile(SPListItem item) { this.item = item; web = item.ParentList.ParentWeb; TimeCreated = DateTime.Now; TimeLastModified = TimeCreated; Properties = new System.Collections.Hashtable(); Level = SPFileLevel.Published; CheckOutType = SPCheckOutType.None; }
        internal SPFile(SPWeb web, string serverRelativeUrl) { this.web = web; missingUrl = serverRelativeUrl; Properties = new System.Collections.Hashtable(); }

        public enum SPCheckOutType { Online = 0, Offline = 1, None = 2 }
        public enum SPLockType { None = 0, Shared = 1, Exclusive = 2 }

        public bool Exists { get { return item != null; } }
        public SPListItem Item { get { return item; } }
        public string Name { get { return item == null ? Path.GetFileName(missingUrl) : item.Name; } }
        public string Title { get { return item == null ? "" : item.Title; } }
        public string ServerRelativeUrl { get { return item == null ? missingUrl : item.FolderUrl.TrimEnd('/') + "/" + item.Name; } }
        public string Url { get { return item == null ? missingUrl.TrimStart('/') : item.Url; } }
        public Guid UniqueId { get { return item == null ? Guid.Empty : item.UniqueId; } }
        public SPWeb Web { get { return web; } }
        public SPFolder ParentFolder { get { return web.GetFolder(ServerRelativeUrl.Substring(0, ServerRelativeUrl.LastIndexOf('/'))); } }
        public long Length { get { return Content.LongLength; } }
        public long TotalLength { get { return Content.LongLength + VersionStore.Sum(v => (long)v.Size); } }
        public DateTime TimeCreated { get; set; }
        public DateTime TimeLastModified { get; set; }
        public SPUser Author { get; set; }
        public SPUser ModifiedBy { get; set; }
        public SPUser CheckedOutByUser { get; set; }
        public SPUser CheckedOutBy { get { return CheckedOutByUser; } }
        public SPUser LockedByUser { get; set; }
        public DateTime CheckedOutDate { get; set; }
        public SPCheckOutType CheckOutType { get; set; }
        public SPCheckOutStatus CheckOutStatus { get { return CheckedOutByUser == null ? SPCheckOutStatus.None : SPCheckOutStatus.ShortTerm; } }
        public string CheckInComment { get; set; }
        public SPFileLevel Level { get; set; }
        public SPLockType LockType { get; set; }
        public int MajorVersion { get { return VersionStore.Count + 1; } }
        public int MinorVersion { get { return 0; } }
        public int UIVersion { get { return MajorVersion * 512; } }
        public string UIVersionLabel { get { return MajorVersion + ".0"; } }
        public SPFileVersionCollection Versions { get { return new SPFileVersionCollection(this, VersionStore); } }
        public System.Collections.Hashtable Properties { get; private set; }
        public string ProgID { get; set; }
        public string ETag { get { return "\"{" + UniqueId + "}," + MajorVersion + "\""; } }
        public string CustomizedPageStatus { get { return "None"; } }

        public byte[] OpenBinary() { return (byte[])Content.Clone(); }
        public Stream OpenBinaryStream() { return new MemoryStream(Content, false); }
        public void SaveBinary(byte[] file)
        {
            if (item != null && item.ParentList.EnableVersioning && Content.Length > 0)
                VersionStore.Add(new SPFileVersion(this, VersionStore.Count + 1, Content, TimeLastModified, ModifiedBy ?? Author, CheckInComment));
            Content = file ?? new byte[0];
            TimeLastModified = DateTime.Now;
            if (item != null) { item.Values["File_x0020_Size"] = Content.Length; item.Update(); }
        }
        public void CheckOut()
        {
            CheckedOutByUser = web.CurrentUser; CheckedOutDate = DateTime.Now; CheckOutType = SPCheckOutType.Online; Level = SPFileLevel.Checkout;
            if (item != null) item.Audit.Record(SPAuditMaskType.CheckOut, SPAuditEventType.CheckOut, "");
        }
        public void CheckIn(string comment)
        {
            CheckInComment = comment; CheckedOutByUser = null; CheckOutType = SPCheckOutType.None; Level = SPFileLevel.Published;
            if (item != null) item.Audit.Record(SPAuditMaskType.CheckIn, SPAuditEventType.CheckIn, "<Comment>" + System.Security.SecurityElement.Escape(comment ?? "") + "</Comment>");
        }
        public void UndoCheckOut() { CheckedOutByUser = null; CheckOutType = SPCheckOutType.None; Level = SPFileLevel.Published; }
        public void Update() { if (item != null) item.Update(); }
        public void Delete() { if (item != null) item.Delete(); }
        public Guid Recycle() { return item == null ? Guid.Empty : item.Recycle(); }
        public override string ToString() { return Url; }
    }

    public partial class SPFileCollection : SPStoreCollection<SPFile>
    {
        readonly SPFolder folder;
        internal SPFileCollection(SPFolder folder, IEnumerable<SPFile> files) : base(files) { this.folder = folder; }
        public SPFile this[string urlOfFile] { get { return FindOrThrow(f => Same(f.Name, urlOfFile) || Same(f.Url, urlOfFile) || Same(f.ServerRelativeUrl, urlOfFile), urlOfFile); } }
        public SPFolder Folder { get { return folder; } }
        public SPFile Add(string urlOfFile, byte[] file) { return Add(urlOfFile, file, true); }
        public SPFile Add(string urlOfFile, Stream file) { using (var ms = new MemoryStream()) { file.CopyTo(ms); return Add(urlOfFile, ms.ToArray(), true); } }
        public SPFile Add(string urlOfFile, byte[] file, bool overwrite)
        {
            if (folder.List == null) throw new InvalidOperationException("Files are added inside a document library.");
            string name = urlOfFile.Substring(urlOfFile.LastIndexOf('/') + 1);
            SPFile existing = Find(f => Same(f.Name, name));
            if (existing != null)
            {
                if (!overwrite) throw new SPException("A file with the name " + name + " already exists.");
                existing.SaveBinary(file);
                return existing;
            }
            SPListItem item = folder.List.NewItem(SPFileSystemObjectType.File, folder.ServerRelativeUrl, name, true);
            SPUser me = folder.ParentWeb.CurrentUser;
            item.File.Author = me; item.File.ModifiedBy = me;
            item.File.Content = file ?? new byte[0];
            item.Values["File_x0020_Size"] = item.File.Content.Length;
            item.Update();
            AddItem(item.File);
            return item.File;
        }
        public void Delete(string urlOfFile) { this[urlOfFile].Delete(); }
    }

    public partial class SPFileVersion
    {
        readonly SPFile file;
        readonly byte[] content;
        internal SPFileVersion(SPFile file, int major, byte[] content, DateTime created, SPUser createdBy, string comment)
        {
            this.file = file; this.content = content; ID = major * 512; VersionLabel = major + ".0"; Created = created; CreatedBy = createdBy; CheckInComment = comment ?? "";
        }
        public int ID { get; private set; }
        public string VersionLabel { get; private set; }
        public DateTime Created { get; private set; }
        public SPUser CreatedBy { get; private set; }
        public string CheckInComment { get; private set; }
        public int Size { get { return content.Length; } }
        public long Length { get { return content.LongLength; } }
        public bool IsCurrentVersion { get { return false; } }
        public SPFileLevel Level { get { return SPFileLevel.Published; } }
        public SPFile File { get { return file; } }
        public string Url { get { return "_vti_history/" + ID + "/" + file.Url; } }
        public byte[] OpenBinary() { return (byte[])content.Clone(); }
        public Stream OpenBinaryStream() { return new MemoryStream(content, false); }
        public System.Collections.Hashtable Properties { get { return new System.Collections.Hashtable { { "vti_sourcecontrolversion", "V" + VersionLabel } }; } }
    }

    public partial class SPFileVersionCollection : SPStoreCollection<SPFileVersion>
    {
        readonly SPFile file;
        internal SPFileVersionCollection(SPFile file, IEnumerable<SPFileVersion> versions) : base(versions) { this.file = file; }
        public SPFile File { get { return file; } }
        public SPFileVersion GetVersionFromID(int vid) { return Find(v => v.ID == vid); }
        public SPFileVersion GetVersionFromLabel(string label) { return Find(v => v.VersionLabel == label); }
        public void DeleteAll() { file.VersionStore.Clear(); Items.Clear(); }
    }

    public partial class SPListItemVersion
    {
        readonly SPListItem item;
        readonly Dictionary<string, object> values;
        internal SPListItemVersion(SPListItem item, Dictionary<string, object> values, bool current) { this.item = item; this.values = values; IsCurrentVersion = current; }
        public string VersionLabel { get { object v; values.TryGetValue("_UIVersionString", out v); return Convert.ToString(v); } }
        public int VersionId { get { object v; values.TryGetValue("_UIVersion", out v); return Convert.ToInt32(v ?? 512); } }
        public DateTime Created { get { object v; values.TryGetValue("Modified", out v); return v is DateTime ? (DateTime)v : DateTime.MinValue; } }
        public SPUser CreatedBy
        {
            get
            {
                object v; values.TryGetValue("Editor", out v);
                string s = Convert.ToString(v); int id;
                if (s.Contains(";#") && int.TryParse(s.Substring(0, s.IndexOf(";#", StringComparison.Ordinal)), out id))
                    return item.ParentList.ParentWeb.SiteUsers.Find(u => u.ID == id);
                return null;
            }
        }
        public bool IsCurrentVersion { get; private set; }
        public SPListItem ListItem { get { return item; } }
        public SPFieldCollection Fields { get { return item.Fields; } }
        public SPModerationInformation ModerationInformation { get { return item.ModerationInformation; } }
        public object this[string fieldName]
        {
            get
            {
                string key = item.InternalNameOf(fieldName) ?? fieldName;
                object v; values.TryGetValue(key, out v);
                return v;
            }
        }
    }

    public partial class SPListItemVersionCollection : SPStoreCollection<SPListItemVersion>
    {
        readonly SPListItem item;
        internal SPListItemVersionCollection(SPListItem item)
            : base(new[] { new SPListItemVersion(item, item.Values, true) }.Concat(item.History.Select(h => new SPListItemVersion(item, h, false))))
        { this.item = item; }
        public SPListItem ListItem { get { return item; } }
        public SPListItemVersion GetVersionFromID(int vid) { return Find(v => v.VersionId == vid); }
        public SPListItemVersion GetVersionFromLabel(string label) { return Find(v => v.VersionLabel == label); }
        public void DeleteAll() { item.History.Clear(); Items.RemoveRange(1, Items.Count - 1); }
    }

    public partial class SPAttachmentCollection : SPStoreCollection<string>
    {
        readonly SPListItem item;
        internal readonly Dictionary<string, byte[]> Content = new Dictionary<string, byte[]>(StringComparer.OrdinalIgnoreCase);
        internal SPAttachmentCollection(SPListItem item) { this.item = item; }
        public string UrlPrefix { get { return item.ParentList.RootFolder.ServerRelativeUrl + "/Attachments/" + item.ID + "/"; } }
        public void Add(string leafName, byte[] data) { if (!Items.Contains(leafName)) AddItem(leafName); Content[leafName] = data ?? new byte[0]; item.Values["Attachments"] = true; }
        public void Delete(string leafName) { RemoveItem(leafName); Content.Remove(leafName); }
        public void Recycle(string leafName) { Delete(leafName); }
    }
}
