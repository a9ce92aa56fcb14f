// Stand-in for SharePoint's server object model (Microsoft.SharePoint.SPField, SPFieldCollection,
// SPContentType, SPContentTypeId, SPContentTypeCollection): site columns, list columns and content
// types of the in-memory farm.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;

namespace Microsoft.SharePoint
{
    public partial class SPField
    {
        public SPField(SPFieldCollection fields, string fieldName) : this(fields, SPFieldType.Text.ToString(), fieldName) { }
        public SPField(SPFieldCollection fields, string typeName, string displayName)
        {
            ParentFields = fields;
            Id = Guid.NewGuid();
            Title = displayName;
            InternalName = (displayName ?? "").Replace(" ", "_x0020_");
            StaticName = InternalName;
            SPFieldType t;
            Type = Enum.TryParse(typeName, true, out t) ? t : SPFieldType.Text;
            TypeAsString = typeName;
            Group = "Custom Columns";
            Description = "";
            CanBeDeleted = true;
            Reorderable = true;
        }
        internal SPFieldCollection ParentFields;
        public Guid Id { get; set; }
        public string Title { get; set; }
        public string InternalName { get; internal set; }
        public string StaticName { get; set; }
        public string EntityPropertyName { get { return InternalName; } }
        public SPFieldType Type { get; set; }
        public string TypeAsString { get; set; }
        public string TypeDisplayName { get { return TypeAsString; } }
        public string TypeShortDescription { get { return TypeAsString; } }
        public string Group { get; set; }
        public string Description { get; set; }
        public bool Hidden { get; set; }
        public bool ReadOnlyField { get; set; }
        public bool Required { get; set; }
        public bool Sealed { get; set; }
        public bool CanBeDeleted { get; set; }
        public bool FromBaseType { get; set; }
        public bool Reorderable { get; set; }
        public bool Sortable { get; set; }
        public bool Filterable { get; set; }
        public bool Indexed { get; set; }
        public bool EnforceUniqueValues { get; set; }
        public bool ShowInDisplayForm { get; set; }
        public bool ShowInEditForm { get; set; }
        public bool ShowInNewForm { get; set; }
        public bool ShowInListSettings { get; set; }
        public bool ShowInViewForms { get; set; }
        public bool ShowInVersionHistory { get; set; }
        public string DefaultValue { get; set; }
        public string DefaultFormula { get; set; }
        public string ValidationFormula { get; set; }
        public string ValidationMessage { get; set; }
        public string Scope { get { return ParentList != null ? ParentList.RootFolder.ServerRelativeUrl : (ParentFields != null && ParentFields.Web != null ? ParentFields.Web.ServerRelativeUrl : "/"); } }
        public SPList ParentList { get { return ParentFields == null ? null : ParentFields.List; } }
        public string SchemaXml
        {
            get
            {
                // Built-in fields come from SharePoint's schema, the others from the web that made them.
                string source = FromBaseType ? "http://schemas.microsoft.com/sharepoint/v3" : "{" + (ParentFields != null && ParentFields.Web != null ? ParentFields.Web.ID : Guid.Empty) + "}";
                return "<Field ID=\"{" + Id + "}\" SourceID=\"" + source + "\" Type=\"" + SecurityElement.Escape(TypeAsString) + "\" Name=\"" + SecurityElement.Escape(InternalName)
                    + "\" StaticName=\"" + SecurityElement.Escape(StaticName) + "\" DisplayName=\"" + SecurityElement.Escape(Title)
                    + "\" Group=\"" + SecurityElement.Escape(Group ?? "") + "\" Required=\"" + (Required ? "TRUE" : "FALSE") + "\" Hidden=\"" + (Hidden ? "TRUE" : "FALSE") + "\" />";
            }
            set { }
        }
        public virtual object GetFieldValue(string value) { return value; }
        public virtual string GetFieldValueAsText(object value) { return value == null ? "" : Convert.ToString(value); }
        public virtual string GetFieldValueAsHtml(object value) { return SecurityElement.Escape(GetFieldValueAsText(value)); }
        public void Update() { }
        public void Update(bool pushChangesToLists) { }
        public void Delete() { if (ParentFields != null) ParentFields.RemoveItem(this); }
        public override string ToString() { return Title; }
    }

    public partial class SPFieldCollection : SPStoreCollection<SPField>
    {
        readonly SPWeb web;
        readonly SPList list;
        internal SPFieldCollection(SPWeb web, SPList list) { this.web = web; this.list = list; }
        internal SPFieldCollection(SPWeb web, SPList list, IEnumerable<SPField> fields) : base(fields) { this.web = web; this.list = list; }
        public SPWeb Web { get { return web; } }
        public SPList List { get { return list; } }

        public SPField this[string displayName] { get { return FindOrThrow(f => Same(f.Title, displayName) || Same(f.InternalName, displayName), displayName); } }
        public SPField this[Guid id] { get { return FindOrThrow(f => f.Id == id, id.ToString()); } }
        public SPField GetField(string strName) { return this[strName]; }
        public SPField GetFieldByInternalName(string strName) { return FindOrThrow(f => Same(f.InternalName, strName), strName); }
        public SPField TryGetFieldByStaticName(string staticName) { return Find(f => Same(f.StaticName, staticName)); }
        public bool ContainsField(string fieldName) { return Find(f => Same(f.Title, fieldName) || Same(f.InternalName, fieldName)) != null; }
        public bool ContainsFieldWithStaticName(string staticName) { return Find(f => Same(f.StaticName, staticName)) != null; }
        public bool Contains(Guid id) { return Find(f => f.Id == id) != null; }
        public string SchemaXml { get { return "<Fields>" + string.Concat(Items.Select(f => f.SchemaXml)) + "</Fields>"; } }

        public string Add(string strDisplayName, SPFieldType type, bool bRequired)
        {
            var f = new SPField(this, type.ToString(), strDisplayName) { Required = bRequired };
            return Add(f);
        }
        public string Add(SPField field)
        {
            field.ParentFields = this;
            string name = field.InternalName; int n = 0;
            while (Find(x => Same(x.InternalName, field.InternalName)) != null) field.InternalName = name + (++n);
            AddItem(field);
            return field.InternalName;
        }
        public void Delete(string strName) { SPField f = Find(x => Same(x.InternalName, strName) || Same(x.Title, strName)); if (f != null) RemoveItem(f); }

        SPField Builtin(string internalName, string title, SPFieldType type, bool hidden, bool readOnly, string group)
        {
            var f = new SPField(this, type.ToString(), title) { InternalName = internalName, StaticName = internalName, Hidden = hidden, ReadOnlyField = readOnly, FromBaseType = true, CanBeDeleted = false, Group = group };
            AddItem(f);
            return f;
        }

        internal void AddSiteDefaults()
        {
            Builtin("Title", "Title", SPFieldType.Text, false, false, "_Hidden");
            Builtin("Created", "Created", SPFieldType.DateTime, false, true, "_Hidden");
            Builtin("Modified", "Modified", SPFieldType.DateTime, false, true, "_Hidden");
            Builtin("Author", "Created By", SPFieldType.User, false, true, "_Hidden");
            Builtin("Editor", "Modified By", SPFieldType.User, false, true, "_Hidden");
        }

        internal void AddListDefaults(bool library)
        {
            Builtin("ID", "ID", SPFieldType.Counter, false, true, "_Hidden");
            Builtin("ContentType", "Content Type", SPFieldType.Computed, false, true, "_Hidden");
            Builtin("ContentTypeId", "Content Type ID", SPFieldType.ContentTypeId, true, true, "_Hidden");
            Builtin("Title", "Title", SPFieldType.Text, false, false, "_Hidden").Required = !library;
            Builtin("Created", "Created", SPFieldType.DateTime, false, true, "_Hidden");
            Builtin("Modified", "Modified", SPFieldType.DateTime, false, true, "_Hidden");
            Builtin("Author", "Created By", SPFieldType.User, false, true, "_Hidden");
            Builtin("Editor", "Modified By", SPFieldType.User, false, true, "_Hidden");
            Builtin("_UIVersionString", "Version", SPFieldType.Text, false, true, "_Hidden");
            Builtin("_UIVersion", "UI Version", SPFieldType.Integer, true, true, "_Hidden");
            Builtin("FileLeafRef", "Name", SPFieldType.File, !library, false, "_Hidden");
            Builtin("FileRef", "URL Path", SPFieldType.Lookup, true, true, "_Hidden");
            Builtin("FileDirRef", "Path", SPFieldType.Lookup, true, true, "_Hidden");
            Builtin("FSObjType", "Item Type", SPFieldType.Lookup, true, true, "_Hidden");
            Builtin("GUID", "GUID", SPFieldType.Guid, true, true, "_Hidden");
            Builtin("UniqueId", "Unique Id", SPFieldType.Lookup, true, true, "_Hidden");
            if (library)
            {
                Builtin("File_x0020_Size", "File Size", SPFieldType.Lookup, true, true, "_Hidden");
                Builtin("File_x0020_Type", "File Type", SPFieldType.Text, true, true, "_Hidden");
                Builtin("CheckoutUser", "Checked Out To", SPFieldType.User, false, true, "_Hidden");
            }
            else Builtin("Attachments", "Attachments", SPFieldType.Attachments, false, false, "_Hidden");
        }
    }

    public partial struct SPContentTypeId : IComparable
    {
        readonly string id;
        public SPContentTypeId(string id) { this.id = (id ?? "").ToUpperInvariant(); }
        public static readonly SPContentTypeId Empty = new SPContentTypeId("");
        public SPContentTypeId Parent { get { return id.Length <= 2 ? Empty : new SPContentTypeId(id.EndsWith("00", StringComparison.Ordinal) ? id.Substring(0, id.Length - 2) : id.Substring(0, id.Length - 2)); } }
        public bool IsChildOf(SPContentTypeId other) { return id.StartsWith(other.id, StringComparison.OrdinalIgnoreCase); }
        public bool IsParentOf(SPContentTypeId other) { return other.IsChildOf(this); }
        public int CompareTo(object obj) { return string.CompareOrdinal(id, obj is SPContentTypeId ? ((SPContentTypeId)obj).id : Convert.ToString(obj)); }
        public override string ToString() { return id ?? ""; }
        public override bool Equals(object obj) { return obj is SPContentTypeId && ((SPContentTypeId)obj).id == id; }
        public override int GetHashCode() { return (id ?? "").GetHashCode(); }
        public static bool operator ==(SPContentTypeId a, SPContentTypeId b) { return a.Equals(b); }
        public static bool operator !=(SPContentTypeId a, SPContentTypeId b) { return !a.Equals(b); }
    }

    public partial class SPContentType
    {
        public SPContentType(SPContentType parentContentType, SPContentTypeCollection parentCollection, string name)
        {
            Parent = parentContentType;
            Name = name;
            Id = new SPContentTypeId((parentContentType == null ? "0x01" : parentContentType.Id.ToString()) + "00" + Guid.NewGuid().ToString("N"));
            Group = "Custom Content Types";
            Description = "";
            FieldLinks = new SPFieldLinkCollection();
            if (parentContentType != null) foreach (SPFieldLink l in parentContentType.FieldLinks) FieldLinks.Add(l);
            if (parentCollection != null) { ParentWeb = parentCollection.Web; ParentList = parentCollection.List; }
            EventReceivers = new SPEventReceiverDefinitionCollection();
            WorkflowAssociations = new Workflow.SPWorkflowAssociationCollection();
        }
        internal SPContentType(string id, string name, string group, SPContentType parent) : this(parent, null, name) { Id = new SPContentTypeId(id); Group = group; Parent = parent ?? this; }

        public SPContentTypeId Id { get; private set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string Group { get; set; }
        public bool Hidden { get; set; }
        public bool ReadOnly { get; set; }
        public bool Sealed { get; set; }
        public SPContentType Parent { get; private set; }
        public SPWeb ParentWeb { get; internal set; }
        public SPList ParentList { get; internal set; }
        public string Scope { get { return ParentList != null ? ParentList.RootFolder.ServerRelativeUrl : (ParentWeb == null ? "/" : ParentWeb.ServerRelativeUrl); } }
        public string DocumentTemplate { get; set; }
        public string DocumentTemplateUrl { get { return DocumentTemplate; } }
        public string NewFormUrl { get; set; }
        public string EditFormUrl { get; set; }
        public string DisplayFormUrl { get; set; }
        public SPFieldLinkCollection FieldLinks { get; private set; }
        public SPEventReceiverDefinitionCollection EventReceivers { get; private set; }
        public Workflow.SPWorkflowAssociationCollection WorkflowAssociations { get; private set; }
        public SPFieldCollection Fields
        {
            get
            {
                SPFieldCollection source = ParentList != null ? ParentList.Fields : (ParentWeb != null ? ParentWeb.AvailableFields : null);
                var fields = FieldLinks.Items.Select(l => source == null ? null : source.Find(f => f.Id == l.Id || SPFieldCollection.Same(f.InternalName, l.Name))).Where(f => f != null);
                return new SPFieldCollection(ParentWeb, ParentList, fields);
            }
        }
        public string SchemaXml { get { return "<ContentType ID=\"" + Id + "\" Name=\"" + SecurityElement.Escape(Name) + "\" Group=\"" + SecurityElement.Escape(Group ?? "") + "\" />"; } }
        public void Update() { }
        public void Update(bool updateChildren) { }
        public void Delete() { }
        public override string ToString() { return Name; }
    }

    public partial class SPFieldLink
    {
        public SPFieldLink(SPField field) { Id = field.Id; Name = field.InternalName; DisplayName = field.Title; Required = field.Required; Hidden = field.Hidden; }
        public Guid Id { get; private set; }
        public string Name { get; private set; }
        public string DisplayName { get; set; }
        public bool Required { get; set; }
        public bool Hidden { get; set; }
        public bool ReadOnly { get; set; }
    }

    public partial class SPFieldLinkCollection : SPStoreCollection<SPFieldLink>
    {
        public SPFieldLink this[Guid id] { get { return Find(l => l.Id == id); } }
        public SPFieldLink this[string name] { get { return Find(l => Same(l.Name, name)); } }
        public void Add(SPFieldLink fieldLink) { if (this[fieldLink.Id] == null) AddItem(fieldLink); }
        public void Delete(Guid id) { SPFieldLink l = this[id]; if (l != null) RemoveItem(l); }
    }

    public partial class SPContentTypeCollection : SPStoreCollection<SPContentType>
    {
        readonly SPWeb web;
        readonly SPList list;
        internal SPContentTypeCollection(SPWeb web, SPList list) { this.web = web; this.list = list; }
        internal SPContentTypeCollection(SPWeb web, SPList list, IEnumerable<SPContentType> items) : base(items) { this.web = web; this.list = list; }
        public SPWeb Web { get { return web; } }
        public SPList List { get { return list; } }
        public SPContentType this[string name] { get { return Find(c => Same(c.Name, name)); } }
        public SPContentType this[SPContentTypeId id] { get { return Find(c => c.Id == id); } }
        public SPContentTypeId BestMatch(SPContentTypeId id)
        {
            SPContentType best = Items.Where(c => id.IsChildOf(c.Id)).OrderByDescending(c => c.Id.ToString().Length).FirstOrDefault();
            return best == null ? SPContentTypeId.Empty : best.Id;
        }
        internal SPContentType FindFor(string name) { return Find(c => Same(c.Name, name)); }

        public SPContentType Add(SPContentType contentType)
        {
            contentType.ParentWeb = web;
            contentType.ParentList = list;
            if (list != null) foreach (SPField f in contentType.Fields.Items.ToList()) if (!list.Fields.Contains(f.Id)) list.Fields.Add(f);
            return AddItem(contentType);
        }
        public void Delete(SPContentTypeId id) { SPContentType c = this[id]; if (c != null) RemoveItem(c); }

        internal void AddDefaults()
        {
            var system = new SPContentType("0x", "System", "_Hidden", null) { Hidden = true };
            var item = new SPContentType("0x01", "Item", "List Content Types", system);
            item.FieldLinks.Add(new SPFieldLink(web.Fields.GetFieldByInternalName("Title")));
            var document = new SPContentType("0x0101", "Document", "Document Content Types", item);
            var folder = new SPContentType("0x0120", "Folder", "Folder Content Types", item);
            var page = new SPContentType("0x010100C568DB52D9D0A14D9B2FDCC96666E9F2007948130EC3DB064584E219954237AF39", "Page", "Publishing Content Types", document);
            var wikiPage = new SPContentType("0x010108", "Wiki Page", "Document Content Types", document);
            var task = new SPContentType("0x0108", "Task", "List Content Types", item);
            var announcement = new SPContentType("0x0104", "Announcement", "List Content Types", item);
            var evt = new SPContentType("0x0102", "Event", "List Content Types", item);
            var contact = new SPContentType("0x0106", "Contact", "List Content Types", item);
            var link = new SPContentType("0x0105", "Link", "List Content Types", item);
            foreach (SPContentType c in new[] { system, item, document, folder, page, wikiPage, task, announcement, evt, contact, link }) { c.ParentWeb = web; AddItem(c); }
        }
    }
}
