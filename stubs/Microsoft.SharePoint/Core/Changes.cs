// Stand-in for SharePoint's server object model (Microsoft.SharePoint): the change log
// (SPChange*, SPChangeToken, SPChangeQuery) and the audit log (SPAudit, SPAuditEntry,
// SPAuditQuery) of a site collection in the in-memory farm. Adding webs, lists and items records
// changes; SPAudit.WriteAuditEvent records audit entries; both are read back through the queries.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.SharePoint
{
    public partial class SPChangeToken
    {
        public SPChangeToken(SPChangeCollection.CollectionScope scope, Guid scopeId, DateTime changeTime)
        {
            Scope = scope; ScopeId = scopeId; ChangeTime = changeTime.Kind == DateTimeKind.Local ? changeTime.ToUniversalTime() : changeTime;
            ChangeNumber = -1;
        }
        public SPChangeToken(string strChangeToken)
        {
            // Form: version;scope;scopeId;ticks;changeNumber
            string[] p = (strChangeToken ?? "").Split(';');
            Scope = p.Length > 1 ? (SPChangeCollection.CollectionScope)int.Parse(p[1]) : SPChangeCollection.CollectionScope.Site;
            ScopeId = p.Length > 2 ? new Guid(p[2]) : Guid.Empty;
            ChangeTime = p.Length > 3 ? new DateTime(long.Parse(p[3]), DateTimeKind.Utc) : DateTime.MinValue;
            ChangeNumber = p.Length > 4 ? long.Parse(p[4]) : -1;
        }
        public SPChangeCollection.CollectionScope Scope { get; private set; }
        public Guid ScopeId { get; private set; }
        public DateTime ChangeTime { get; private set; }
        public long ChangeNumber { get; internal set; }
        public override string ToString() { return "1;" + (int)Scope + ";" + ScopeId + ";" + ChangeTime.Ticks + ";" + ChangeNumber; }
        public int CompareTo(SPChangeToken other) { return ChangeNumber != -1 && other.ChangeNumber != -1 ? ChangeNumber.CompareTo(other.ChangeNumber) : ChangeTime.CompareTo(other.ChangeTime); }
    }

    public partial class SPChange
    {
        protected SPChange(SPChangeType changeType) { ChangeType = changeType; }
        public SPChangeType ChangeType { get; internal set; }
        public DateTime Time { get; internal set; }
        public SPChangeToken ChangeToken { get; internal set; }
        public Guid SiteId { get; internal set; }
        internal virtual Guid WebIdOrEmpty { get { return Guid.Empty; } }
        internal virtual Guid ListIdOrEmpty { get { return Guid.Empty; } }
    }

    public partial class SPChangeItem : SPChange
    {
        public SPChangeItem(SPChangeType changeType, int id, Guid listId, Guid webId, Guid uniqueId) : base(changeType) { Id = id; ListId = listId; WebId = webId; UniqueId = uniqueId; }
        public int Id { get; private set; }
        public Guid ListId { get; private set; }
        public Guid WebId { get; private set; }
        public Guid UniqueId { get; private set; }
        public string BeforeUrl { get; set; }
        public SPFileSystemObjectType FileSystemObjectType { get; set; }
        public bool Hidden { get; set; }
        public SPListTemplateType ListTemplate { get; set; }
        public string ContentTypeId { get; set; }
        internal override Guid WebIdOrEmpty { get { return WebId; } }
        internal override Guid ListIdOrEmpty { get { return ListId; } }
    }

    public partial class SPChangeFile : SPChange
    {
        public SPChangeFile(SPChangeType changeType, Guid uniqueId, Guid webId) : base(changeType) { UniqueId = uniqueId; WebId = webId; }
        public Guid UniqueId { get; private set; }
        public Guid WebId { get; private set; }
        internal override Guid WebIdOrEmpty { get { return WebId; } }
    }

    public partial class SPChangeFolder : SPChange
    {
        public SPChangeFolder(SPChangeType changeType, Guid uniqueId, Guid webId) : base(changeType) { UniqueId = uniqueId; WebId = webId; }
        public Guid UniqueId { get; private set; }
        public Guid WebId { get; private set; }
        internal override Guid WebIdOrEmpty { get { return WebId; } }
    }

    public partial class SPChangeList : SPChange
    {
        public SPChangeList(SPChangeType changeType, Guid id, Guid webId) : base(changeType) { Id = id; WebId = webId; }
        public Guid Id { get; private set; }
        public Guid WebId { get; private set; }
        internal override Guid WebIdOrEmpty { get { return WebId; } }
        internal override Guid ListIdOrEmpty { get { return Id; } }
    }

    public partial class SPChangeWeb : SPChange
    {
        public SPChangeWeb(SPChangeType changeType, Guid id) : base(changeType) { Id = id; }
        public Guid Id { get; private set; }
        internal override Guid WebIdOrEmpty { get { return Id; } }
    }

    public partial class SPChangeSite : SPChange
    {
        public SPChangeSite(SPChangeType changeType, Guid id) : base(changeType) { Id = id; }
        public Guid Id { get; private set; }
    }

    public partial class SPChangeUser : SPChange
    {
        public SPChangeUser(SPChangeType changeType, int id) : base(changeType) { Id = id; }
        public int Id { get; private set; }
        public bool Activate { get; set; }
    }

    public partial class SPChangeGroup : SPChange
    {
        public SPChangeGroup(SPChangeType changeType, int id, int userId) : base(changeType) { Id = id; UserId = userId; }
        public int Id { get; private set; }
        public int UserId { get; private set; }
    }

    public partial class SPChangeField : SPChange
    {
        public SPChangeField(SPChangeType changeType, Guid id, Guid webId) : base(changeType) { Id = id; WebId = webId; }
        public Guid Id { get; private set; }
        public Guid WebId { get; private set; }
        internal override Guid WebIdOrEmpty { get { return WebId; } }
    }

    public partial class SPChangeContentType : SPChange
    {
        public SPChangeContentType(SPChangeType changeType, SPContentTypeId id, Guid webId) : base(changeType) { Id = id; WebId = webId; }
        public SPContentTypeId Id { get; private set; }
        public Guid WebId { get; private set; }
        internal override Guid WebIdOrEmpty { get { return WebId; } }
    }

    public partial class SPChangeView : SPChange
    {
        public SPChangeView(SPChangeType changeType, Guid id, Guid listId, Guid webId) : base(changeType) { Id = id; ListId = listId; WebId = webId; }
        public Guid Id { get; private set; }
        public Guid ListId { get; private set; }
        public Guid WebId { get; private set; }
        internal override Guid WebIdOrEmpty { get { return WebId; } }
        internal override Guid ListIdOrEmpty { get { return ListId; } }
    }

    public partial class SPChangeAlert : SPChange
    {
        public SPChangeAlert(SPChangeType changeType, Guid id, Guid webId) : base(changeType) { Id = id; WebId = webId; }
        public Guid Id { get; private set; }
        public Guid WebId { get; private set; }
        internal override Guid WebIdOrEmpty { get { return WebId; } }
    }

    public partial class SPChangeSecurityPolicy : SPChange
    {
        public SPChangeSecurityPolicy(SPChangeType changeType) : base(changeType) { }
    }

    public partial class SPChangeCollection : SPStoreCollection<SPChange>
    {
        public enum CollectionScope { ContentDB = 0, Site = 1, Web = 2, List = 3 }
        internal SPChangeCollection(IEnumerable<SPChange> changes) : base(changes) { }
        public SPChangeToken LastChangeToken { get { return Items.Count == 0 ? null : Items[Items.Count - 1].ChangeToken; } }

        internal static SPChangeCollection Select(IEnumerable<SPChange> log, SPChangeQuery query, Func<SPChange, bool> scope)
        {
            IEnumerable<SPChange> changes = log.Where(scope).Where(query.Accepts);
            if (query.FetchLimit > 0) changes = changes.Take((int)query.FetchLimit);
            return new SPChangeCollection(changes.ToList());
        }
    }

    public partial class SPChangeQuery
    {
        /// <summary>SharePoint's order: first whether all object types are returned, then whether all change types are.</summary>
        public SPChangeQuery(bool allObjectTypes, bool allChangeTypes)
        {
            Add = Update = Delete = Rename = Move = Restore = RoleDefinitionAdd = RoleDefinitionDelete = RoleDefinitionUpdate
                = RoleAssignmentAdd = RoleAssignmentDelete = GroupMembershipAdd = GroupMembershipDelete = SystemUpdate = Navigation = allChangeTypes;
            Item = List = Web = Site = File = Folder = Alert = User = Group = ContentType = Field = SecurityPolicy = View = allObjectTypes;
        }
        public bool Add { get; set; }
        public bool Update { get; set; }
        public bool Delete { get; set; }
        public bool Rename { get; set; }
        public bool Move { get; set; }
        public bool Restore { get; set; }
        public bool RoleDefinitionAdd { get; set; }
        public bool RoleDefinitionDelete { get; set; }
        public bool RoleDefinitionUpdate { get; set; }
        public bool RoleAssignmentAdd { get; set; }
        public bool RoleAssignmentDelete { get; set; }
        public bool GroupMembershipAdd { get; set; }
        public bool GroupMembershipDelete { get; set; }
        public bool SystemUpdate { get; set; }
        public bool Navigation { get; set; }
        public bool Item { get; set; }
        public bool List { get; set; }
        public bool Web { get; set; }
        public bool Site { get; set; }
        public bool File { get; set; }
        public bool Folder { get; set; }
        public bool Alert { get; set; }
        public bool User { get; set; }
        public bool Group { get; set; }
        public bool ContentType { get; set; }
        public bool Field { get; set; }
        public bool SecurityPolicy { get; set; }
        public bool View { get; set; }
        public SPChangeToken ChangeTokenStart { get; set; }
        public SPChangeToken ChangeTokenEnd { get; set; }
        public long FetchLimit { get; set; } = 1000;
        public bool RecursiveAll { get; set; }

        internal bool Accepts(SPChange c)
        {
            if (ChangeTokenStart != null && c.ChangeToken.CompareTo(ChangeTokenStart) <= 0) return false;
            if (ChangeTokenEnd != null && c.ChangeToken.CompareTo(ChangeTokenEnd) > 0) return false;
            bool objectOk = c is SPChangeItem ? Item : c is SPChangeList ? List : c is SPChangeWeb ? Web : c is SPChangeSite ? Site
                : c is SPChangeFile ? File : c is SPChangeFolder ? Folder : c is SPChangeAlert ? Alert : c is SPChangeUser ? User
                : c is SPChangeGroup ? Group : c is SPChangeContentType ? ContentType : c is SPChangeField ? Field
                : c is SPChangeSecurityPolicy ? SecurityPolicy : c is SPChangeView ? View : true;
            if (!objectOk) return false;
            switch (c.ChangeType)
            {
                case SPChangeType.Add: return Add;
                case SPChangeType.Update: return Update;
                case SPChangeType.Delete: return Delete;
                case SPChangeType.Rename: return Rename;
                case SPChangeType.MoveAway: case SPChangeType.MoveInto: return Move;
                case SPChangeType.Restore: return Restore;
                case SPChangeType.RoleAdd: return RoleDefinitionAdd;
                case SPChangeType.RoleDelete: return RoleDefinitionDelete;
                case SPChangeType.RoleUpdate: return RoleDefinitionUpdate;
                case SPChangeType.AssignmentAdd: return RoleAssignmentAdd;
                case SPChangeType.AssignmentDelete: return RoleAssignmentDelete;
                case SPChangeType.MemberAdd: return GroupMembershipAdd;
                case SPChangeType.MemberDelete: return GroupMembershipDelete;
                case SPChangeType.SystemUpdate: return SystemUpdate;
                case SPChangeType.Navigation: return Navigation;
                default: return true;
            }
        }
    }

    public partial class SPAuditEntry
    {
        public SPAuditEntry() { Occurred = DateTime.UtcNow; EventSource = SPAuditEventSource.SharePoint; LocationType = SPAuditLocationType.URL; }
        public Guid SiteId { get; set; }
        public Guid ItemId { get; set; }
        public SPAuditItemType ItemType { get; set; }
        public int UserId { get; set; }
        public string MachineName { get; set; }
        public string MachineIP { get; set; }
        public string DocLocation { get; set; }
        public SPAuditLocationType LocationType { get; set; }
        public DateTime Occurred { get; set; }
        public SPAuditEventType Event { get; set; }
        public string EventName { get; set; }
        public SPAuditEventSource EventSource { get; set; }
        public string SourceName { get; set; }
        public string EventData { get; set; }
        public string AppPrincipalId { get; set; }
    }

    public enum SPAuditEventSource { SharePoint = 0, ObjectModel = 1 }

    public partial class SPAuditEntryCollection : SPStoreCollection<SPAuditEntry>
    {
        internal SPAuditEntryCollection(IEnumerable<SPAuditEntry> entries) : base(entries) { }
    }

    /// <summary>The audit settings of a site, web, list or item; entries are kept by the site collection.</summary>
    public partial class SPAudit
    {
        readonly SPSite site;
        readonly object owner;
        internal SPAudit(SPSite site, object owner) { this.site = site; this.owner = owner; }
        public SPAuditMaskType AuditFlags { get; set; }
        public bool UseAuditFlagCache { get; set; }
        public void Update() { }

        /// <summary>Entries about this object (all of the site collection's for the site's SPAudit).</summary>
        public SPAuditEntryCollection GetEntries()
        {
            IEnumerable<SPAuditEntry> entries = site.Store.AuditLog;
            if (owner != null) entries = entries.Where(e => e.ItemId == OwnerId());
            return new SPAuditEntryCollection(entries.ToList());
        }
        /// <summary>Entries of the site collection that the query's restrictions select.</summary>
        public SPAuditEntryCollection GetEntries(SPAuditQuery query)
        {
            return new SPAuditEntryCollection(query.Filter(site.Store.AuditLog).ToList());
        }

        Guid OwnerId()
        {
            if (owner is SPWeb) return ((SPWeb)owner).ID;
            if (owner is SPList) return ((SPList)owner).ID;
            if (owner is SPListItem) return ((SPListItem)owner).UniqueId;
            return site.ID;
        }

        SPAuditItemType OwnerType()
        {
            if (owner is SPWeb) return SPAuditItemType.Web;
            if (owner is SPList) return SPAuditItemType.List;
            if (owner is SPListItem) return ((SPListItem)owner).File != null ? SPAuditItemType.Document : SPAuditItemType.ListItem;
            return SPAuditItemType.Site;
        }

        string OwnerLocation()
        {
            if (owner is SPWeb) return ((SPWeb)owner).ServerRelativeUrl.TrimStart('/');
            if (owner is SPList) return ((SPList)owner).RootFolder.ServerRelativeUrl.TrimStart('/');
            if (owner is SPListItem) return SPSite.NormalizePath(((SPListItem)owner).ParentList.ParentWeb.ServerRelativeUrl + "/" + ((SPListItem)owner).Url).TrimStart('/');
            return site.ServerRelativeUrl.TrimStart('/');
        }

        int CurrentUserId()
        {
            SPUserToken token = site.UserToken;
            SPUser user = token == null ? null : site.SiteUsersStore.GetByLoginNameNoThrow(token.LoginName);
            return user == null ? site.RootWeb.CurrentUser.ID : user.ID;
        }

        public void WriteAuditEvent(SPAuditEventType eventType, string sourceName, string eventData)
        {
            WriteAuditEvent(eventType, null, sourceName, eventData);
        }
        public bool WriteAuditEvent(string eventName, string sourceName, string eventData)
        {
            WriteAuditEvent(SPAuditEventType.Custom, eventName, sourceName, eventData);
            return true;
        }
        void WriteAuditEvent(SPAuditEventType eventType, string eventName, string sourceName, string eventData)
        {
            site.Store.AuditLog.Add(new SPAuditEntry
            {
                SiteId = site.ID, ItemId = OwnerId(), ItemType = OwnerType(), DocLocation = OwnerLocation(), UserId = CurrentUserId(),
                Event = eventType, EventName = eventName, SourceName = sourceName, EventData = eventData ?? "",
                EventSource = SPAuditEventSource.ObjectModel, MachineName = Environment.MachineName, MachineIP = "127.0.0.1"
            });
        }

        /// <summary>Stores a prepared entry (stand-in helper for tests and the farm loader).</summary>
        public void AddEntry(SPAuditEntry entry)
        {
            if (entry.SiteId == Guid.Empty) entry.SiteId = site.ID;
            if (entry.ItemId == Guid.Empty) { entry.ItemId = OwnerId(); entry.ItemType = OwnerType(); }
            if (entry.DocLocation == null) entry.DocLocation = OwnerLocation();
            site.Store.AuditLog.Add(entry);
        }

        /// <summary>What is audited for this object: its own flags, its list's and the site collection's.</summary>
        SPAuditMaskType EffectiveFlags()
        {
            SPAuditMaskType flags = AuditFlags | site.Store.Audit.AuditFlags;
            if (owner is SPListItem) flags |= ((SPListItem)owner).ParentList.Audit.AuditFlags;
            return flags;
        }

        /// <summary>Writes an entry when the event's kind is audited, as SharePoint does on each audited action.</summary>
        internal void Record(SPAuditMaskType mask, SPAuditEventType eventType, string eventData)
        {
            if ((EffectiveFlags() & mask) == 0) return;
            site.Store.AuditLog.Add(new SPAuditEntry
            {
                SiteId = site.ID, ItemId = OwnerId(), ItemType = OwnerType(),
                DocLocation = owner is SPWeb && ((SPWeb)owner).IsRootWeb ? "" : OwnerLocation(),
                UserId = CurrentUserId(), Event = eventType, EventData = eventData ?? "", EventSource = SPAuditEventSource.SharePoint,
                MachineName = Environment.MachineName, MachineIP = "127.0.0.1"
            });
        }

        public bool DeleteEntries(DateTime deleteEndDate)
        {
            site.Store.AuditLog.RemoveAll(e => e.Occurred < deleteEndDate);
            return true;
        }
        public int DeleteEntriesInBatch(DateTime deleteEndDate) { int n = site.Store.AuditLog.RemoveAll(e => e.Occurred < deleteEndDate); return n; }
    }

    public partial class SPAuditQuery
    {
        readonly SPSite site;
        readonly List<SPAuditEventType> events = new List<SPAuditEventType>();
        Guid? itemId; string urlPrefix; int? userId; DateTime? start, end;
        public SPAuditQuery(SPSite site) { this.site = site; }
        public int RowLimit { get; set; }
        public void AddEventRestriction(SPAuditEventType eventType) { events.Add(eventType); }
        public void RestrictToList(SPList list) { itemId = null; urlPrefix = list.RootFolder.ServerRelativeUrl.TrimStart('/'); }
        public void RestrictToListItem(SPListItem item) { itemId = item.UniqueId; }
        public void RestrictToUser(int userId) { this.userId = userId; }
        public void RestrictToUser(SPUser user) { userId = user.ID; }
        public void RestrictToUrl(string url) { urlPrefix = url.TrimStart('/'); }
        public void SetRangeStart(DateTime dateTime) { start = dateTime.Kind == DateTimeKind.Local ? dateTime.ToUniversalTime() : dateTime; }
        public void SetRangeEnd(DateTime dateTime) { end = dateTime.Kind == DateTimeKind.Local ? dateTime.ToUniversalTime() : dateTime; }

        internal IEnumerable<SPAuditEntry> Filter(IEnumerable<SPAuditEntry> entries)
        {
            if (events.Count > 0) entries = entries.Where(e => events.Contains(e.Event));
            if (itemId.HasValue) entries = entries.Where(e => e.ItemId == itemId.Value);
            if (urlPrefix != null) entries = entries.Where(e => (e.DocLocation ?? "").StartsWith(urlPrefix, StringComparison.OrdinalIgnoreCase));
            if (userId.HasValue) entries = entries.Where(e => e.UserId == userId.Value);
            if (start.HasValue) entries = entries.Where(e => e.Occurred >= start.Value);
            if (end.HasValue) entries = entries.Where(e => e.Occurred <= end.Value);
            if (RowLimit > 0) entries = entries.Take(RowLimit);
            return entries;
        }
    }
}
