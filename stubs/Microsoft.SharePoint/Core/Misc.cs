// Stand-in for SharePoint's server object model (Microsoft.SharePoint): views, forms, event
// receivers, features, list and web templates, regional settings, recycle bin, alerts and user
// custom actions of the in-memory farm.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using Microsoft.SharePoint.Administration;

namespace Microsoft.SharePoint
{
    public partial class SPView
    {
        readonly SPList list;
        internal SPView(SPList list, string title, StringCollection fields, string query, uint rowLimit, bool paged, bool isDefault)
        {
            this.list = list; Title = title; ID = Guid.NewGuid(); Query = query ?? ""; RowLimit = rowLimit; Paged = paged; DefaultView = isDefault;
            ViewFields = new SPViewFieldCollection(this, fields == null ? new string[0] : fields.Cast<string>());
            Type = "HTML"; Scope = SPViewScope.Default;
            string name = (title ?? "View").Replace(" ", "");
            ServerRelativeUrl = list.RootFolder.ServerRelativeUrl + (list.BaseType == SPBaseType.DocumentLibrary ? "/Forms/" : "/") + name + ".aspx";
        }
        public Guid ID { get; private set; }
        public string Title { get; set; }
        public string Query { get; set; }
        public uint RowLimit { get; set; }
        public bool Paged { get; set; }
        public bool DefaultView { get; set; }
        public bool Hidden { get; set; }
        public bool PersonalView { get; set; }
        public bool MobileView { get; set; }
        public bool MobileDefaultView { get; set; }
        public bool ReadOnlyView { get; set; }
        public bool Threaded { get; set; }
        public string Type { get; set; }
        public SPViewScope Scope { get; set; }
        public string Aggregations { get; set; }
        public string AggregationsStatus { get; set; }
        public string JSLink { get; set; }
        public string BaseViewID { get; set; } = "1";
        public SPViewFieldCollection ViewFields { get; private set; }
        public SPList ParentList { get { return list; } }
        public string ServerRelativeUrl { get; private set; }
        public string Url { get { string w = list.ParentWeb.ServerRelativeUrl == "/" ? "" : list.ParentWeb.ServerRelativeUrl; return ServerRelativeUrl.Substring(w.Length + 1); } }
        public string ViewData { get; set; }
        public string Toolbar { get; set; }
        public string StyleId { get; set; }
        public bool TabularView { get; set; }
        public bool IncludeRootFolder { get; set; }
        public string HtmlSchemaXml { get { return SchemaXml; } }
        public string SchemaXml
        {
            get
            {
                return "<View Name=\"{" + ID + "}\" DisplayName=\"" + System.Security.SecurityElement.Escape(Title) + "\" Url=\"" + ServerRelativeUrl + "\"><Query>" + Query
                    + "</Query><ViewFields>" + string.Concat(ViewFields.Items.Select(f => "<FieldRef Name=\"" + f + "\" />")) + "</ViewFields><RowLimit>" + RowLimit + "</RowLimit></View>";
            }
        }
        public void Update() { }
        public override string ToString() { return Title; }
    }

    public partial class SPViewFieldCollection : SPStoreCollection<string>
    {
        readonly SPView view;
        internal SPViewFieldCollection(SPView view, IEnumerable<string> fields) : base(fields) { this.view = view; }
        public SPView View { get { return view; } }
        public string SchemaXml { get { return string.Concat(Items.Select(f => "<FieldRef Name=\"" + f + "\" />")); } }
        public bool Exists(string strField) { return Items.Contains(strField, StringComparer.OrdinalIgnoreCase); }
        public void Add(string strField) { if (!Exists(strField)) AddItem(strField); }
        public void Add(SPField field) { Add(field.InternalName); }
        public void Delete(string strField) { Items.RemoveAll(f => Same(f, strField)); }
        public void DeleteAll() { Items.Clear(); }
        public StringCollection ToStringCollection() { var c = new StringCollection(); c.AddRange(Items.ToArray()); return c; }
    }

    public partial class SPViewCollection : SPStoreCollection<SPView>
    {
        readonly SPList list;
        internal SPViewCollection(SPList list) { this.list = list; }
        public SPList List { get { return list; } }
        public SPView this[string displayName] { get { return FindOrThrow(v => Same(v.Title, displayName), displayName); } }
        public SPView this[Guid id] { get { return FindOrThrow(v => v.ID == id, id.ToString()); } }
        public SPView Add(string strViewName, StringCollection strCollViewFields, string strQuery, uint iRowLimit, bool bPaged, bool bMakeViewDefault)
        {
            if (bMakeViewDefault) foreach (SPView v in Items) v.DefaultView = false;
            return AddItem(new SPView(list, strViewName, strCollViewFields, strQuery, iRowLimit, bPaged, bMakeViewDefault));
        }
        public void Delete(Guid viewId) { SPView v = Find(x => x.ID == viewId); if (v != null) RemoveItem(v); }
    }

    public partial class SPViewStyle { public int ID { get; set; } public string Title { get; set; } public string PreviewImageUrl { get; set; } }

    public partial class SPForm
    {
        internal SPForm(SPList list, PAGETYPE type, string name)
        {
            Type = type;
            ServerRelativeUrl = list.RootFolder.ServerRelativeUrl + (list.BaseType == SPBaseType.DocumentLibrary ? "/Forms/" : "/") + name;
            string w = list.ParentWeb.ServerRelativeUrl == "/" ? "" : list.ParentWeb.ServerRelativeUrl;
            Url = ServerRelativeUrl.Substring(w.Length + 1);
            TemplateName = "ListForm";
            ID = Guid.NewGuid();
        }
        public Guid ID { get; private set; }
        public PAGETYPE Type { get; private set; }
        public string Url { get; private set; }
        public string ServerRelativeUrl { get; private set; }
        public string TemplateName { get; set; }
        public string SchemaXml { get { return "<Form Type=\"" + Type + "\" Url=\"" + Url + "\" />"; } }
    }

    public partial class SPFormCollection : SPStoreCollection<SPForm>
    {
        readonly SPList list;
        internal SPFormCollection(SPList list)
        {
            this.list = list;
            AddItem(new SPForm(list, PAGETYPE.PAGE_DISPLAYFORM, "DispForm.aspx"));
            AddItem(new SPForm(list, PAGETYPE.PAGE_EDITFORM, "EditForm.aspx"));
            AddItem(new SPForm(list, PAGETYPE.PAGE_NEWFORM, list.BaseType == SPBaseType.DocumentLibrary ? "Upload.aspx" : "NewForm.aspx"));
        }
        public SPForm this[PAGETYPE type] { get { return Find(f => f.Type == type); } }
        public SPForm this[string url] { get { return Find(f => Same(f.Url, url) || Same(f.ServerRelativeUrl, url)); } }
        public SPList List { get { return list; } }
    }

    public partial class SPEventReceiverDefinition
    {
        public SPEventReceiverDefinition() { Id = Guid.NewGuid(); Synchronization = SPEventReceiverSynchronization.Default; }
        public Guid Id { get; internal set; }
        public string Name { get; set; }
        public string Assembly { get; set; }
        public string Class { get; set; }
        public string Data { get; set; }
        public string Filter { get; set; }
        public SPEventReceiverType Type { get; set; }
        public int SequenceNumber { get; set; }
        public SPEventReceiverSynchronization Synchronization { get; set; }
        public SPEventHostType HostType { get; internal set; }
        public Guid HostId { get; internal set; }
        public Guid SiteId { get; internal set; }
        public Guid WebId { get; internal set; }
        public int Credential { get; set; }
        public string ContextId { get; set; }
        public string Url { get; set; }
        public void Update() { }
        public void Delete() { if (Owner != null) Owner.RemoveItem(this); }
        internal SPEventReceiverDefinitionCollection Owner;
    }

    public partial class SPEventReceiverDefinitionCollection : SPStoreCollection<SPEventReceiverDefinition>
    {
        public SPEventReceiverDefinition this[Guid id] { get { return Find(e => e.Id == id); } }
        public SPEventReceiverDefinition Add() { var d = new SPEventReceiverDefinition { Owner = this }; return AddItem(d); }
        public void Add(SPEventReceiverType receiverType, string assembly, string className)
        {
            SPEventReceiverDefinition d = Add();
            d.Type = receiverType; d.Assembly = assembly; d.Class = className; d.SequenceNumber = 10000;
        }
        public void Add(Guid receiverId, SPEventReceiverType receiverType, string assembly, string className)
        {
            Add(receiverType, assembly, className);
            Items[Items.Count - 1].Id = receiverId;
        }
        public bool EventReceiverDefinitionExist(Guid id) { return this[id] != null; }
    }

    public partial class SPFeature
    {
        internal SPFeature(SPFeatureDefinition definition, object parent)
        {
            Definition = definition; DefinitionId = definition.Id; Parent = parent; TimeActivated = DateTime.Now; Properties = new SPFeaturePropertyCollection();
            Version = definition.Version;
        }
        public SPFeatureDefinition Definition { get; private set; }
        public Guid DefinitionId { get; private set; }
        public object Parent { get; private set; }
        public DateTime TimeActivated { get; set; }
        public Version Version { get; set; }
        public SPFeaturePropertyCollection Properties { get; private set; }
        public SPFeatureDefinitionScope FeatureDefinitionScope { get { return SPFeatureDefinitionScope.Farm; } }
    }

    public enum SPFeatureDefinitionScope { None = 0, Farm = 1, Site = 2, Web = 3 }

    public partial class SPFeatureProperty
    {
        public SPFeatureProperty(string name, string value) { Name = name; Value = value; }
        public string Name { get; set; }
        public string Value { get; set; }
    }

    public partial class SPFeaturePropertyCollection : SPStoreCollection<SPFeatureProperty>
    {
        public SPFeatureProperty this[string name] { get { return Find(p => Same(p.Name, name)); } }
        public void Add(SPFeatureProperty property) { AddItem(property); }
    }

    /// <summary>Activated features of a farm, web application, site collection or web.</summary>
    public partial class SPFeatureCollection : SPStoreCollection<SPFeature>
    {
        readonly object parent;
        internal SPFeatureCollection(object parent) { this.parent = parent; }
        public SPFeature this[Guid featureId] { get { return Find(f => f.DefinitionId == featureId); } }
        public SPFeature Add(Guid featureId) { return Add(featureId, false); }
        public SPFeature Add(Guid featureId, bool force)
        {
            SPFeature existing = this[featureId];
            if (existing != null) { if (force) return existing; throw new InvalidOperationException("Feature '" + featureId + "' is already activated at scope."); }
            SPFeatureDefinition def = SPFarm.Local.FeatureDefinitions[featureId];
            if (def == null) throw new InvalidOperationException("Feature '" + featureId + "' is not installed in this farm.");
            return AddItem(new SPFeature(def, parent));
        }
        public void Remove(Guid featureId) { SPFeature f = this[featureId]; if (f != null) RemoveItem(f); }
        public void Remove(Guid featureId, bool force) { Remove(featureId); }
    }

    public partial class SPListTemplate
    {
        internal SPListTemplate(string name, SPListTemplateType type, SPBaseType baseType, string description)
        {
            Name = name; Type = type; BaseType = baseType; Description = description; InternalName = name.Replace(" ", ""); FeatureId = Guid.Empty; ImageUrl = "/_layouts/15/images/itgen.png";
        }
        public string Name { get; private set; }
        public string InternalName { get; private set; }
        public string Description { get; private set; }
        public SPListTemplateType Type { get; private set; }
        public int Type_Client { get { return (int)Type; } }
        public SPBaseType BaseType { get; private set; }
        public Guid FeatureId { get; private set; }
        public string ImageUrl { get; private set; }
        public bool Hidden { get; set; }
        public bool Unique { get; set; }
        public bool OnQuickLaunch { get; set; }
        public string DocumentTemplate { get; set; }
        public bool AllowsFolderCreation { get { return true; } }
        public bool IsCustomTemplate { get; set; }
        public string SchemaXml { get { return "<ListTemplate Name=\"" + InternalName + "\" Type=\"" + (int)Type + "\" BaseType=\"" + (int)BaseType + "\" />"; } }
        public override string ToString() { return Name; }
    }

    public partial class SPListTemplateCollection : SPStoreCollection<SPListTemplate>
    {
        internal SPListTemplateCollection(IEnumerable<SPListTemplate> items) : base(items) { }
        public SPListTemplate this[string name] { get { return FindOrThrow(t => Same(t.Name, name) || Same(t.InternalName, name), name); } }
        internal static SPListTemplateCollection Defaults()
        {
            return new SPListTemplateCollection(new[]
            {
                new SPListTemplate("Custom List", SPListTemplateType.GenericList, SPBaseType.GenericList, "A blank list."),
                new SPListTemplate("Document Library", SPListTemplateType.DocumentLibrary, SPBaseType.DocumentLibrary, "A place for storing documents."),
                new SPListTemplate("Survey", SPListTemplateType.Survey, SPBaseType.Survey, "A list of questions."),
                new SPListTemplate("Links", SPListTemplateType.Links, SPBaseType.GenericList, "A list of links."),
                new SPListTemplate("Announcements", SPListTemplateType.Announcements, SPBaseType.GenericList, "A list of news items."),
                new SPListTemplate("Contacts", SPListTemplateType.Contacts, SPBaseType.GenericList, "A list of people."),
                new SPListTemplate("Calendar", SPListTemplateType.Events, SPBaseType.GenericList, "A calendar."),
                new SPListTemplate("Tasks", SPListTemplateType.Tasks, SPBaseType.GenericList, "A list of tasks."),
                new SPListTemplate("Discussion Board", SPListTemplateType.DiscussionBoard, SPBaseType.DiscussionBoard, "A discussion board."),
                new SPListTemplate("Picture Library", SPListTemplateType.PictureLibrary, SPBaseType.DocumentLibrary, "A picture library."),
                new SPListTemplate("Form Library", SPListTemplateType.XMLForm, SPBaseType.DocumentLibrary, "A form library."),
                new SPListTemplate("Wiki Page Library", SPListTemplateType.WebPageLibrary, SPBaseType.DocumentLibrary, "A wiki page library."),
                new SPListTemplate("Issue Tracking", SPListTemplateType.IssueTracking, SPBaseType.Issue, "An issue list."),
                new SPListTemplate("Custom List in Datasheet View", SPListTemplateType.CustomGrid, SPBaseType.GenericList, "A datasheet list."),
                new SPListTemplate("Data Connection Library", SPListTemplateType.DataConnectionLibrary, SPBaseType.DocumentLibrary, "A data connection library."),
            });
        }
    }

    public partial class SPWebTemplate
    {
        internal SPWebTemplate(string name, string title, int id, uint lcid) { Name = name; Title = title; ID = id; Lcid = lcid; Description = title; }
        public string Name { get; private set; }
        public string Title { get; private set; }
        public int ID { get; private set; }
        public uint Lcid { get; private set; }
        public string Description { get; internal set; }
        public bool IsHidden { get; set; }
        public bool IsRootWebOnly { get; set; }
        public bool IsSubWebOnly { get; set; }
        public bool IsCustomTemplate { get; set; }
        public string DisplayCategory { get; set; }
        public string ImageUrl { get; set; }
        public int CompatibilityLevel { get { return 15; } }
        public override string ToString() { return Name; }
    }

    public partial class SPWebTemplateCollection : SPStoreCollection<SPWebTemplate>
    {
        internal SPWebTemplateCollection(IEnumerable<SPWebTemplate> items) : base(items) { }
        public SPWebTemplate this[string name] { get { return FindOrThrow(t => Same(t.Name, name), name); } }
        internal static SPWebTemplateCollection Defaults(uint lcid)
        {
            return new SPWebTemplateCollection(new[]
            {
                new SPWebTemplate("STS#0", "Team Site", 1, lcid) { DisplayCategory = "Collaboration" },
                new SPWebTemplate("STS#1", "Blank Site", 1, lcid) { DisplayCategory = "Collaboration" },
                new SPWebTemplate("BLOG#0", "Blog", 9, lcid) { DisplayCategory = "Collaboration" },
                new SPWebTemplate("PROJECTSITE#0", "Project Site", 6221, lcid) { DisplayCategory = "Collaboration" },
                new SPWebTemplate("BDR#0", "Document Center", 7, lcid) { DisplayCategory = "Enterprise" },
                new SPWebTemplate("SRCHCEN#0", "Enterprise Search Center", 50, lcid) { DisplayCategory = "Enterprise" },
                new SPWebTemplate("BLANKINTERNET#0", "Publishing Site", 53, lcid) { DisplayCategory = "Publishing" },
            });
        }
    }

    public partial class SPSite
    {
        /// <summary>The site collection's own web templates (its solution gallery's), offered beside the defaults.</summary>
        internal readonly List<SPWebTemplate> CustomWebTemplates = new List<SPWebTemplate>();
    }

    public partial class SPTimeZone
    {
        readonly TimeZoneInfo zone;
        internal SPTimeZone(int id, TimeZoneInfo zone) { ID = (ushort)id; this.zone = zone ?? TimeZoneInfo.Utc; }
        public ushort ID { get; private set; }
        public string Description { get { return zone.DisplayName; } }
        public SPTimeZoneInformation Information { get { return new SPTimeZoneInformation { Bias = (int)-zone.BaseUtcOffset.TotalMinutes }; } }
        public DateTime UTCToLocalTime(DateTime date) { return TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(date, DateTimeKind.Unspecified), zone); }
        public DateTime LocalTimeToUTC(DateTime date) { return TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(date, DateTimeKind.Unspecified), zone); }
        public override string ToString() { return Description; }
    }

    public partial struct SPTimeZoneInformation { public int Bias; public int StandardBias; public int DaylightBias; }

    public partial class SPTimeZoneCollection : SPStoreCollection<SPTimeZone> { }

    public partial class SPRegionalSettings
    {
        public SPRegionalSettings(SPWeb web)
        {
            LocaleId = 1033; Collation = 25; CalendarType = 1; Time24 = false; FirstDayOfWeek = 0; WorkDayStartHour = 480; WorkDayEndHour = 1020;
            WorkDays = 62; FirstWeekOfYear = 0; TimeZone = new SPTimeZone(13, TimeZoneInfo.Local); AlternateCalendarType = 0; ShowWeeks = false; AdjustHijriDays = 0;
        }
        public uint LocaleId { get; set; }
        public short Collation { get; set; }
        public short CalendarType { get; set; }
        public short AlternateCalendarType { get; set; }
        public bool Time24 { get; set; }
        public uint FirstDayOfWeek { get; set; }
        public short FirstWeekOfYear { get; set; }
        public short WorkDayStartHour { get; set; }
        public short WorkDayEndHour { get; set; }
        public short WorkDays { get; set; }
        public bool ShowWeeks { get; set; }
        public short AdjustHijriDays { get; set; }
        public SPTimeZone TimeZone { get; set; }
        public string DateSeparator { get { return CultureInfo.GetCultureInfo((int)LocaleId).DateTimeFormat.DateSeparator; } }
        public string TimeSeparator { get { return CultureInfo.GetCultureInfo((int)LocaleId).DateTimeFormat.TimeSeparator; } }
        public string DecimalSeparator { get { return CultureInfo.GetCultureInfo((int)LocaleId).NumberFormat.NumberDecimalSeparator; } }
        public string ThousandSeparator { get { return CultureInfo.GetCultureInfo((int)LocaleId).NumberFormat.NumberGroupSeparator; } }
        public uint DateFormat { get { return 0; } }
        public string LocaleName { get { return CultureInfo.GetCultureInfo((int)LocaleId).DisplayName; } }
        public bool IsRightToLeft { get { return CultureInfo.GetCultureInfo((int)LocaleId).TextInfo.IsRightToLeft; } }
        public SPTimeZoneCollection TimeZones { get { return new SPTimeZoneCollection(); } }
        public static SPRegionalSettings GlobalServerRegionalSettings { get { return new SPRegionalSettings(null); } }
        public void Update() { }
    }

    public partial class SPLanguage
    {
        public SPLanguage(int lcid) { LCID = lcid; }
        public int LCID { get; private set; }
        public string DisplayName { get { return CultureInfo.GetCultureInfo(LCID).DisplayName; } }
        public string LanguageTag { get { return CultureInfo.GetCultureInfo(LCID).Name; } }
    }

    public partial class SPLanguageCollection : SPStoreCollection<SPLanguage>
    {
        public SPLanguageCollection() { }
        public SPLanguageCollection(IEnumerable<SPLanguage> items) : base(items) { }
    }

    public partial class SPRecycleBinItem
    {
        internal SPRecycleBinItem(SPWeb web, string title, string dirName, string leafName, SPRecycleBinItemType type, SPUser deletedBy)
        {
            ID = Guid.NewGuid(); WebId = web.ID; SiteId = web.Site.ID; Title = title; DirName = dirName; LeafName = leafName; ItemType = type;
            ItemState = SPRecycleBinItemState.FirstStageRecycleBin; DeletedBy = deletedBy; DeletedDate = DateTime.Now; Web = web;
            DeletedByName = deletedBy == null ? "" : deletedBy.Name; DeletedByEmail = deletedBy == null ? "" : deletedBy.Email; AuthorName = DeletedByName;
        }
        public Guid ID { get; private set; }
        public Guid WebId { get; private set; }
        public Guid SiteId { get; private set; }
        public string Title { get; set; }
        public string DirName { get; set; }
        public string LeafName { get; set; }
        public SPRecycleBinItemType ItemType { get; set; }
        public SPRecycleBinItemState ItemState { get; set; }
        public SPUser DeletedBy { get; set; }
        public string DeletedByName { get; set; }
        public string DeletedByEmail { get; set; }
        public DateTime DeletedDate { get; set; }
        public SPUser Author { get; set; }
        public string AuthorName { get; set; }
        public string AuthorEmail { get; set; }
        public long Size { get; set; }
        public string ImageUrl { get { return "/_layouts/15/images/icgen.gif"; } }
        public string ProgId { get; set; }
        public SPWeb Web { get; internal set; }
        internal Guid DocId;
        internal DateTime TimeCreated;
        internal string EditorName;
        public void Delete() { }
        public void Restore() { }
    }

    public partial class SPRecycleBinItemCollection : SPStoreCollection<SPRecycleBinItem>
    {
        public SPRecycleBinItemCollection() { }
        internal SPRecycleBinItemCollection(IEnumerable<SPRecycleBinItem> items) : base(items) { }
        public SPRecycleBinItem GetItemById(Guid id) { return FindOrThrow(i => i.ID == id, id.ToString()); }
        public SPRecycleBinItem this[Guid id] { get { return GetItemById(id); } }
        public SPRecycleBinItemCollectionPosition ItemCollectionPosition { get; set; }
    }

    public partial class SPRecycleBinItemCollectionPosition { }

    public partial class SPAlert
    {
        public SPAlert() { ID = Guid.NewGuid(); }
        public Guid ID { get; internal set; }
        public string Title { get; set; }
        public SPUser User { get; set; }
        public int UserId { get { return User == null ? 0 : User.ID; } }
        public SPList List { get; set; }
        public Guid ListID { get { return List == null ? Guid.Empty : List.ID; } }
        public string ListUrl { get { return List == null ? "" : List.RootFolder.Url; } }
        public SPListItem Item { get; set; }
        public int ItemID { get { return Item == null ? 0 : Item.ID; } }
        public SPAlertType AlertType { get; set; }
        public SPAlertFrequency AlertFrequency { get; set; }
        public SPEventType EventType { get; set; }
        public int EventTypeBitmask { get; set; }
        public DateTime AlertTime { get; set; }
        public string AlertTemplateName { get; set; }
        public string Filter { get; set; }
        public SPAlertStatus Status { get; set; }
        public SPPropertyBag Properties { get; } = new SPPropertyBag();
        public void Update() { }
    }

    public enum SPAlertStatus { On = 0, Off = 1 }

    public partial class SPAlertCollection : SPStoreCollection<SPAlert>
    {
        public SPAlertCollection() { }
        internal SPAlertCollection(IEnumerable<SPAlert> items) : base(items) { }
        public SPAlert this[Guid id] { get { return Find(a => a.ID == id); } }
        public SPAlert Add() { return AddItem(new SPAlert()); }
        public Guid Add(SPList list, SPEventType eventType, SPAlertFrequency alertFrequency) { SPAlert a = Add(); a.List = list; a.EventType = eventType; a.AlertFrequency = alertFrequency; a.AlertType = SPAlertType.List; return a.ID; }
        public void Delete(Guid id) { SPAlert a = this[id]; if (a != null) RemoveItem(a); }
    }

    public partial class SPUserCustomAction
    {
        public SPUserCustomAction() { Id = Guid.NewGuid(); }
        public Guid Id { get; internal set; }
        public string Name { get; set; }
        public string Title { get; set; }
        public string Description { get; set; }
        public string Location { get; set; }
        public string Group { get; set; }
        public string Url { get; set; }
        public string ScriptSrc { get; set; }
        public string ScriptBlock { get; set; }
        public string CommandUIExtension { get; set; }
        public string RegistrationId { get; set; }
        public SPUserCustomActionRegistrationType RegistrationType { get; set; }
        public SPUserCustomActionScope Scope { get; set; }
        public int Sequence { get; set; }
        public SPBasePermissions Rights { get; set; }
        public string ImageUrl { get; set; }
        public Version VersionOfUserCustomAction { get; set; }
        public void Update() { }
        public void Delete() { }
    }

    public partial class SPUserCustomActionCollection : SPStoreCollection<SPUserCustomAction>
    {
        public SPUserCustomAction this[Guid id] { get { return Find(a => a.Id == id); } }
        public SPUserCustomAction Add() { return AddItem(new SPUserCustomAction()); }
        public void Clear() { Items.Clear(); }
    }

    public partial class SPUserSolution
    {
        public SPUserSolution(string name, Guid solutionId, SPUserSolutionStatus status) { Name = name; SolutionId = solutionId; Status = status; }
        public string Name { get; private set; }
        public Guid SolutionId { get; private set; }
        public SPUserSolutionStatus Status { get; set; }
        public string Signature { get; set; }
        public bool HasAssemblies { get; set; }
    }

    public enum SPUserSolutionStatus { Deactivated = 0, Activated = 1 }

    public partial class SPUserSolutionCollection : SPStoreCollection<SPUserSolution>
    {
        public SPUserSolution this[Guid solutionId] { get { return Find(s => s.SolutionId == solutionId); } }
        public SPUserSolution Add(SPUserSolution solution) { return AddItem(solution); }
    }
}
