// Stand-in for SharePoint's server object model (Microsoft.SharePoint.SPListItem, SPListItemCollection,
// SPQuery): items keep their field values by internal name; SPQuery runs the CAML Where/OrderBy
// subset the collectors send (Eq, Neq, Gt, Geq, Lt, Leq, Contains, BeginsWith, IsNull, IsNotNull, And, Or).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Microsoft.SharePoint.Workflow;

namespace Microsoft.SharePoint
{
    public partial class SPListItem : SPSecurableObject
    {
        readonly SPList list;
        internal readonly Dictionary<string, object> Values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        internal readonly List<Dictionary<string, object>> History = new List<Dictionary<string, object>>();
        bool isNew = true;
        SPFile file;
        SPFolder folder;

        internal SPListItem(SPList list, int id, SPFileSystemObjectType type, string folderUrl, string leafName, bool hasFile)
        {
            this.list = list;
            ID = id;
            UniqueId = Guid.NewGuid();
            FileSystemObjectType = type;
            FolderUrl = folderUrl;
            Workflows = new SPWorkflowCollection();
            Attachments = new SPAttachmentCollection(this);
            Audit = new SPAudit(list.ParentWeb.Site, this);
            SPUser me = list.ParentWeb.CurrentUser;
            DateTime now = DateTime.Now;
            Values["ID"] = id;
            Values["Created"] = now;
            Values["Modified"] = now;
            Values["Author"] = me.ID + ";#" + me.Name;
            Values["Editor"] = me.ID + ";#" + me.Name;
            Values["GUID"] = UniqueId;
            Values["UniqueId"] = UniqueId;
            Values["FSObjType"] = (int)type;
            Values["FileDirRef"] = folderUrl;
            Values["FileLeafRef"] = leafName ?? (id + "_.000");
            Values["_UIVersionString"] = "1.0";
            Values["_UIVersion"] = 512;
            SPContentType ct = list.ContentTypes.Items.FirstOrDefault();
            if (type == SPFileSystemObjectType.Folder) ct = list.ParentWeb.AvailableContentTypes.FindFor("Folder") ?? ct;
            if (ct != null) { Values["ContentType"] = ct.Name; Values["ContentTypeId"] = ct.Id.ToString(); }
            if (type == SPFileSystemObjectType.File && hasFile) { file = new SPFile(this); Values["File_x0020_Type"] = System.IO.Path.GetExtension(Name).TrimStart('.'); }
            if (type == SPFileSystemObjectType.Folder) folder = new SPFolder(list.ParentWeb, list, this, FolderUrl.TrimEnd('/') + "/" + Values["FileLeafRef"]);
        }

        public int ID { get; private set; }
        public Guid UniqueId { get; private set; }
        public SPList ParentList { get { return list; } }
        public SPFileSystemObjectType FileSystemObjectType { get; private set; }
        internal string FolderUrl { get; private set; }
        public SPAudit Audit { get; private set; }
        public SPWorkflowCollection Workflows { get; private set; }
        public SPAttachmentCollection Attachments { get; private set; }
        public SPFile File { get { return file; } }
        public SPFolder Folder { get { return folder; } }
        internal SPFile FileCore { get { return file; } }
        internal SPFolder FolderCore { get { return folder; } }
        public SPFieldCollection Fields { get { return list.Fields; } }
        public SPListItemVersionCollection Versions { get { return new SPListItemVersionCollection(this); } }

        public string Name { get { return Convert.ToString(Values["FileLeafRef"]); } }
        public string DisplayName { get { return IsPlainItem ? Title : Name; } }
        internal bool IsPlainItem { get { return file == null && folder == null; } }
        public string Title
        {
            get
            {
                object t; Values.TryGetValue("Title", out t);
                string s = Convert.ToString(t);
                return string.IsNullOrEmpty(s) && !IsPlainItem ? System.IO.Path.GetFileNameWithoutExtension(Name) : s;
            }
        }
        public string Url
        {
            get
            {
                if (IsPlainItem)
                    return Relative(list.RootFolder.ServerRelativeUrl) + "/" + ID + "_.000";
                return Relative(FolderUrl.TrimEnd('/') + "/" + Name);
            }
        }
        string Relative(string serverRelativeUrl)
        {
            string webPath = list.ParentWeb.ServerRelativeUrl == "/" ? "" : list.ParentWeb.ServerRelativeUrl;
            return serverRelativeUrl.StartsWith(webPath + "/") ? serverRelativeUrl.Substring(webPath.Length + 1) : serverRelativeUrl.TrimStart('/');
        }
        public SPContentType ContentType
        {
            get
            {
                object id; Values.TryGetValue("ContentTypeId", out id);
                return list.ContentTypes.Items.FirstOrDefault(c => c.Id.ToString() == Convert.ToString(id)) ?? list.ContentTypes.Items.FirstOrDefault();
            }
        }
        public SPContentTypeId ContentTypeId { get { SPContentType c = ContentType; return c == null ? SPContentTypeId.Empty : c.Id; } }
        public string ProgId { get; set; }
        public SPModerationInformation ModerationInformation { get; set; }
        public SPListItemVersion LatestVersion { get { return Versions[0]; } }
        /// <summary>The user in the item's Author value.</summary>
        internal SPUser AuthorUser { get { string s = Convert.ToString(Values["Author"]); return list.ParentWeb.SiteUsers.Find(u => s.StartsWith(u.ID + ";#")); } }

        protected internal override SPSecurableObject ParentSecurable { get { return list; } }
        internal override SPWeb OwningWeb { get { return list.ParentWeb; } }

        internal string InternalNameOf(string name)
        {
            SPField f = list.Fields.Find(x => SPFieldCollection.Same(x.InternalName, name)) ?? list.Fields.Find(x => SPFieldCollection.Same(x.Title, name));
            return f == null ? null : f.InternalName;
        }

        public object this[string fieldName]
        {
            get
            {
                string key = InternalNameOf(fieldName);
                if (key == null)
                {
                    object raw;
                    if (Values.TryGetValue(fieldName, out raw)) return raw;
                    throw new ArgumentException("Value does not fall within the expected range.");
                }
                object v; Values.TryGetValue(key, out v);
                return v;
            }
            set { Values[InternalNameOf(fieldName) ?? fieldName] = value; }
        }

        public object this[Guid fieldId]
        {
            get { SPField f = list.Fields[fieldId]; return this[f.InternalName]; }
            set { SPField f = list.Fields[fieldId]; this[f.InternalName] = value; }
        }

        public object this[int index]
        {
            get { return this[list.Fields[index].InternalName]; }
            set { this[list.Fields[index].InternalName] = value; }
        }

        public object GetFormattedValue(string fieldName) { object v = this[fieldName]; return v == null ? "" : Convert.ToString(v, CultureInfo.CurrentCulture); }

        public string XML
        {
            get
            {
                var row = new XElement("z_row");
                foreach (var kv in Values) row.Add(new XAttribute("ows_" + System.Xml.XmlConvert.EncodeLocalName(kv.Key), Convert.ToString(kv.Value, CultureInfo.InvariantCulture) ?? ""));
                return row.ToString().Replace("z_row", "z:row");
            }
        }

        internal void Snapshot()
        {
            History.Insert(0, new Dictionary<string, object>(Values, StringComparer.OrdinalIgnoreCase));
        }

        public void Update() { Save(true, true); }
        /// <summary>Saves without touching Modified and Editor, as SharePoint's SystemUpdate does.</summary>
        public void SystemUpdate() { Save(false, false); }
        public void SystemUpdate(bool incrementListItemVersion) { Save(incrementListItemVersion, false); }
        public void UpdateOverwriteVersion() { Save(false, true); }

        void Save(bool newVersion, bool touch)
        {
            if (!isNew)
            {
                if (touch)
                {
                    Values["Modified"] = DateTime.Now;
                    SPUser me = list.ParentWeb.CurrentUser;
                    Values["Editor"] = me.ID + ";#" + me.Name;
                }
                if (newVersion && list.EnableVersioning)
                {
                    Snapshot();
                    int major = History.Count + 1;
                    Values["_UIVersionString"] = major + ".0";
                    Values["_UIVersion"] = major * 512;
                }
            }
            bool added = isNew;
            list.Commit(this, isNew);
            isNew = false;
            if (!added) Audit.Record(SPAuditMaskType.Update, SPAuditEventType.Update, "");
        }

        public void Delete() { list.Remove(this, false); }
        public Guid Recycle() { list.Remove(this, true); return UniqueId; }
        public override string ToString() { return DisplayName; }
    }

    public partial class SPModerationInformation
    {
        public SPModerationStatusType Status { get; set; }
        public string Comment { get; set; }
    }
    public enum SPModerationStatusType { Approved = 0, Denied = 1, Pending = 2, Draft = 3, Scheduled = 4 }

    public partial class SPListItemCollection : SPStoreCollection<SPListItem>
    {
        readonly SPList list;
        internal SPListItemCollection(SPList list, IEnumerable<SPListItem> items) : base(items) { this.list = list; }
        public SPList List { get { return list; } }
        public SPListItem GetItemById(int id) { return list.GetItemById(id); }
        public SPListItem this[Guid uniqueId] { get { return FindOrThrow(i => i.UniqueId == uniqueId, uniqueId.ToString()); } }
        public SPListItemCollectionPosition ListItemCollectionPosition { get; internal set; }
        public System.Data.DataTable GetDataTable()
        {
            var table = new System.Data.DataTable();
            foreach (SPListItem item in Items)
            {
                foreach (var kv in item.Values) if (!table.Columns.Contains(kv.Key)) table.Columns.Add(kv.Key, typeof(object));
                System.Data.DataRow row = table.NewRow();
                foreach (var kv in item.Values) row[kv.Key] = kv.Value ?? DBNull.Value;
                table.Rows.Add(row);
            }
            return table;
        }

        /// <summary>A new item of the list; it is stored at its first Update().</summary>
        public SPListItem Add() { return list.NewItem(SPFileSystemObjectType.File, null, null, false); }
        public SPListItem Add(string folderUrl, SPFileSystemObjectType underlyingObjectType) { return Add(folderUrl, underlyingObjectType, null); }
        public SPListItem Add(string folderUrl, SPFileSystemObjectType underlyingObjectType, string leafName)
        {
            SPListItem item = list.NewItem(underlyingObjectType, string.IsNullOrEmpty(folderUrl) ? null : folderUrl, leafName, false);
            if (leafName != null && underlyingObjectType == SPFileSystemObjectType.Folder) item["Title"] = leafName;
            return item;
        }
        public void Delete(int index) { Items[index].Delete(); Items.RemoveAt(index); }
        public void DeleteItemById(int id) { list.GetItemById(id).Delete(); }
        public int NumberOfFields { get { return list.Fields.Count; } }
    }

    public partial class SPListItemCollectionPosition
    {
        public SPListItemCollectionPosition(string pagingInfo) { PagingInfo = pagingInfo; }
        public string PagingInfo { get; private set; }
    }

    public enum SPQueryThrottleOption { Default = 0, Override = 1, Strict = 2 }

    public partial class SPQuery
    {
        public SPQuery() { Query = ""; ViewFields = ""; ViewAttributes = ""; }
        public SPQuery(SPView view) : this() { Query = view.Query; RowLimit = view.RowLimit; }
        public SPQuery(SPQuery query) : this() { Query = query.Query; ViewFields = query.ViewFields; ViewAttributes = query.ViewAttributes; RowLimit = query.RowLimit; Folder = query.Folder; }
        public string Query { get; set; }
        public string ViewFields { get; set; }
        public string ViewXml { get; set; }
        public string ViewAttributes { get; set; }
        public uint RowLimit { get; set; }
        public SPFolder Folder { get; set; }
        public bool IncludeMandatoryColumns { get; set; }
        public bool IncludeAllUserPermissions { get; set; }
        public bool IncludePermissions { get; set; }
        public bool ViewFieldsOnly { get; set; }
        public bool DatesInUtc { get; set; }
        public bool ExpandRecurrence { get; set; }
        public bool ExpandUserField { get; set; }
        public bool ItemIdQuery { get; set; }
        public string Lists { get; set; }
        public string Webs { get; set; }
        public SPListItemCollectionPosition ListItemCollectionPosition { get; set; }
        public SPQueryThrottleOption QueryThrottleMode { get; set; }

        internal static SPListItemCollection Run(SPList list, SPQuery query)
        {
            string caml = query.Query ?? "";
            string attributes = query.ViewAttributes ?? "";
            uint rowLimit = query.RowLimit;
            if (!string.IsNullOrEmpty(query.ViewXml))
            {
                XElement view = XElement.Parse(query.ViewXml);
                XElement q = view.Element("Query");
                caml = q == null ? "" : string.Concat(q.Elements().Select(e => e.ToString()));
                XAttribute scope = view.Attribute("Scope");
                if (scope != null) attributes = "Scope=\"" + scope.Value + "\"";
                XElement rl = view.Element("RowLimit");
                if (rl != null) uint.TryParse(rl.Value, out rowLimit);
            }
            XElement root = XElement.Parse("<Q>" + caml + "</Q>");
            if (root.Element("View") != null) // a whole <View> in Query
            {
                XElement q = root.Element("View").Element("Query");
                root = XElement.Parse("<Q>" + (q == null ? "" : string.Concat(q.Elements().Select(e => e.ToString()))) + "</Q>");
            }
            if (root.Element("Query") != null) root = root.Element("Query");

            string scopeText = attributes.ToLowerInvariant();
            bool recursive = scopeText.Contains("recursive");
            bool filesOnly = scopeText.Contains("filesonly");
            string folderUrl = (query.Folder ?? list.RootFolder).ServerRelativeUrl;

            IEnumerable<SPListItem> items = list.Store.Where(i =>
                recursive ? SPSite.PathStartsWith(i.FolderUrl, folderUrl) : string.Equals(i.FolderUrl, folderUrl, StringComparison.OrdinalIgnoreCase));
            if (scopeText.Contains("recursiveall") == false && recursive) items = items.Where(i => i.FileSystemObjectType != SPFileSystemObjectType.Folder);
            if (filesOnly) items = items.Where(i => i.FileSystemObjectType == SPFileSystemObjectType.File);

            XElement where = root.Element("Where");
            if (where != null && where.Elements().Any()) items = items.Where(i => Match(i, where.Elements().First()));

            XElement orderBy = root.Element("OrderBy");
            if (orderBy != null)
            {
                IOrderedEnumerable<SPListItem> ordered = null;
                foreach (XElement f in orderBy.Elements("FieldRef"))
                {
                    string name = (string)f.Attribute("Name");
                    bool desc = string.Equals((string)f.Attribute("Ascending"), "FALSE", StringComparison.OrdinalIgnoreCase);
                    Func<SPListItem, object> key = i => Comparable(Value(i, name));
                    ordered = ordered == null ? (desc ? items.OrderByDescending(key, ValueComparer.Instance) : items.OrderBy(key, ValueComparer.Instance))
                                              : (desc ? ordered.ThenByDescending(key, ValueComparer.Instance) : ordered.ThenBy(key, ValueComparer.Instance));
                }
                if (ordered != null) items = ordered;
            }
            List<SPListItem> result = items.ToList();
            if (rowLimit > 0 && result.Count > rowLimit) result = result.Take((int)rowLimit).ToList();
            return new SPListItemCollection(list, result);
        }

        static object Value(SPListItem item, string fieldName)
        {
            string key = item.InternalNameOf(fieldName) ?? fieldName;
            object v; item.Values.TryGetValue(key, out v);
            return v;
        }

        static object Comparable(object v)
        {
            string s = v as string;
            if (s != null && s.Contains(";#")) return s.Substring(s.IndexOf(";#", StringComparison.Ordinal) + 2);
            return v;
        }

        static bool Match(SPListItem item, XElement e)
        {
            switch (e.Name.LocalName)
            {
                case "And": return e.Elements().All(c => Match(item, c));
                case "Or": return e.Elements().Any(c => Match(item, c));
            }
            XElement fieldRef = e.Element("FieldRef");
            if (fieldRef == null) return true;
            object actual = Value(item, (string)fieldRef.Attribute("Name"));
            bool lookupId = string.Equals((string)fieldRef.Attribute("LookupId"), "TRUE", StringComparison.OrdinalIgnoreCase);
            if (lookupId && actual is string && ((string)actual).Contains(";#")) actual = ((string)actual).Substring(0, ((string)actual).IndexOf(";#", StringComparison.Ordinal));
            else actual = Comparable(actual);
            XElement valueElement = e.Element("Value");
            string expected = valueElement == null ? null : valueElement.Value;
            string type = valueElement == null ? "Text" : ((string)valueElement.Attribute("Type") ?? "Text");
            switch (e.Name.LocalName)
            {
                case "IsNull": return actual == null || Convert.ToString(actual) == "";
                case "IsNotNull": return !(actual == null || Convert.ToString(actual) == "");
                case "Contains": return actual != null && Convert.ToString(actual).IndexOf(expected ?? "", StringComparison.OrdinalIgnoreCase) >= 0;
                case "BeginsWith": return actual != null && Convert.ToString(actual).StartsWith(expected ?? "", StringComparison.OrdinalIgnoreCase);
                case "In":
                    XElement values = e.Element("Values");
                    return values != null && values.Elements("Value").Any(v => Compare(actual, v.Value, (string)v.Attribute("Type") ?? "Text") == 0);
            }
            if (actual == null) return e.Name.LocalName == "Neq";
            int cmp = Compare(actual, expected, type);
            switch (e.Name.LocalName)
            {
                case "Eq": return cmp == 0;
                case "Neq": return cmp != 0;
                case "Gt": return cmp > 0;
                case "Geq": return cmp >= 0;
                case "Lt": return cmp < 0;
                case "Leq": return cmp <= 0;
                default: return true;
            }
        }

        static int Compare(object actual, string expected, string type)
        {
            switch (type.ToLowerInvariant())
            {
                case "integer": case "counter": case "number": case "currency": case "lookup":
                    double a, b;
                    if (double.TryParse(Convert.ToString(actual, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, out a)
                        && double.TryParse(expected, NumberStyles.Any, CultureInfo.InvariantCulture, out b)) return a.CompareTo(b);
                    break;
                case "datetime":
                    DateTime da, db;
                    DateTime.TryParse(Convert.ToString(actual, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, out da);
                    if (actual is DateTime) da = (DateTime)actual;
                    if (DateTime.TryParse(expected, CultureInfo.InvariantCulture, DateTimeStyles.None, out db)) return da.CompareTo(db);
                    break;
                case "boolean":
                    string s = Convert.ToString(actual);
                    bool ba = s == "1" || string.Equals(s, "true", StringComparison.OrdinalIgnoreCase);
                    bool bb = expected == "1" || string.Equals(expected, "true", StringComparison.OrdinalIgnoreCase);
                    return ba.CompareTo(bb);
            }
            return string.Compare(Convert.ToString(actual, CultureInfo.InvariantCulture), expected, StringComparison.OrdinalIgnoreCase);
        }

        sealed class ValueComparer : IComparer<object>
        {
            internal static readonly ValueComparer Instance = new ValueComparer();
            public int Compare(object x, object y)
            {
                if (x == null) return y == null ? 0 : -1;
                if (y == null) return 1;
                if (x.GetType() == y.GetType() && x is IComparable) return ((IComparable)x).CompareTo(y);
                return string.Compare(Convert.ToString(x, CultureInfo.InvariantCulture), Convert.ToString(y, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
