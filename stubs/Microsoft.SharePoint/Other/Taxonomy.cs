// Stand-in for SharePoint's managed metadata API (Microsoft.SharePoint.Taxonomy.dll): term stores,
// groups, term sets and terms kept in memory by the farm (built in code or from the farm file).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.SharePoint.Administration;

namespace Microsoft.SharePoint.Administration
{
    public partial class SPFarm
    {
        internal readonly List<Microsoft.SharePoint.Taxonomy.TermStore> TermStoreList = new List<Microsoft.SharePoint.Taxonomy.TermStore>();
    }
}

namespace Microsoft.SharePoint.Taxonomy
{
    public partial class TaxonomySession
    {
        readonly SPSite site;
        public TaxonomySession(SPSite site) : this(site, false) { }
        public TaxonomySession(SPSite site, bool updateCache) { this.site = site; }
        public TermStoreCollection TermStores { get { return new TermStoreCollection(SPFarm.Local.TermStoreList.Where(t => t.Online)); } }
        public TermStore DefaultKeywordsTermStore { get { return SPFarm.Local.TermStoreList.FirstOrDefault(); } }
        public TermStore DefaultSiteCollectionTermStore { get { return SPFarm.Local.TermStoreList.FirstOrDefault(); } }
        public IEnumerable<string> OfflineTermStoreNames { get { return SPFarm.Local.TermStoreList.Where(t => !t.Online).Select(t => t.Name).ToList(); } }
        public static void SyncHiddenList(SPSite site) { }
        public TermCollection GetTerms(string termLabel, bool trimUnavailable)
        {
            return new TermCollection(SPFarm.Local.TermStoreList.SelectMany(s => s.AllTerms()).Where(t => string.Equals(t.Name, termLabel, StringComparison.OrdinalIgnoreCase)));
        }
        public Term GetTerm(Guid id) { return SPFarm.Local.TermStoreList.SelectMany(s => s.AllTerms()).FirstOrDefault(t => t.Id == id); }
    }

    public abstract partial class TaxonomyItem
    {
        protected TaxonomyItem(string name) { Id = Guid.NewGuid(); Name = name; CreatedDate = DateTime.Now; LastModifiedDate = CreatedDate; }
        public Guid Id { get; internal set; }
        public virtual string Name { get; set; }
        public DateTime CreatedDate { get; set; }
        public DateTime LastModifiedDate { get; set; }
        internal abstract TermStore OwningStore { get; }
        public void Delete() { }
        public override string ToString() { return Name; }
    }

    public partial class TermStore : TaxonomyItem
    {
        internal readonly List<Group> GroupList = new List<Group>();
        internal TermStore(string name) : base(name) { DefaultLanguage = 1033; WorkingLanguage = 1033; Languages = new List<int> { 1033 }; Online = true; }
        internal override TermStore OwningStore { get { return this; } }
        public int DefaultLanguage { get; set; }
        public int WorkingLanguage { get; set; }
        public IList<int> Languages { get; private set; }
        public bool IsOnline { get { return Online; } }
        internal bool Online { get; set; }
        public GroupCollection Groups { get { return new GroupCollection(GroupList); } }
        public Group CreateGroup(string name) { var g = new Group(this, name); GroupList.Add(g); return g; }
        public Group GetGroup(Guid id) { return GroupList.FirstOrDefault(g => g.Id == id); }
        public TermSet GetTermSet(Guid id) { return GroupList.SelectMany(g => g.TermSetList).FirstOrDefault(t => t.Id == id); }
        public Term GetTerm(Guid id) { return AllTerms().FirstOrDefault(t => t.Id == id); }
        internal IEnumerable<Term> AllTerms() { return GroupList.SelectMany(g => g.TermSetList).SelectMany(s => s.AllTermsList()); }
        public void CommitAll() { }
    }

    public partial class Group : TaxonomyItem
    {
        readonly TermStore store;
        internal readonly List<TermSet> TermSetList = new List<TermSet>();
        internal Group(TermStore store, string name) : base(name) { this.store = store; Description = ""; }
        internal override TermStore OwningStore { get { return store; } }
        public TermStore TermStore { get { return store; } }
        public string Description { get; set; }
        public bool IsSystemGroup { get; set; }
        public bool IsSiteCollectionGroup { get; set; }
        public TermSetCollection TermSets { get { return new TermSetCollection(TermSetList); } }
        public TermSet CreateTermSet(string name) { var s = new TermSet(this, name); TermSetList.Add(s); return s; }
        public TermSet CreateTermSet(string name, int lcid) { return CreateTermSet(name); }
    }

    public abstract partial class TermSetItem : TaxonomyItem
    {
        internal readonly List<Term> TermList = new List<Term>();
        protected TermSetItem(string name) : base(name) { CustomProperties = new Dictionary<string, string>(); }
        public TermCollection Terms { get { return new TermCollection(TermList); } }
        public string Owner { get; set; }
        public bool IsAvailableForTagging { get; set; } = true;
        public IDictionary<string, string> CustomProperties { get; private set; }
        public abstract TermSet TermSetOwner { get; }
        public Term CreateTerm(string name, int lcid) { var t = new Term(TermSetOwner, this as Term, name); TermList.Add(t); return t; }
        public Term CreateTerm(string name, int lcid, Guid newTermId) { Term t = CreateTerm(name, lcid); t.Id = newTermId; return t; }
        internal IEnumerable<Term> AllTermsList() { foreach (Term t in TermList) { yield return t; foreach (Term c in t.AllTermsList()) yield return c; } }
    }

    public partial class TermSet : TermSetItem
    {
        readonly Group group;
        internal TermSet(Group group, string name) : base(name) { this.group = group; Description = ""; Contact = ""; IsOpenForTermCreation = false; Stakeholders = new List<string>(); }
        internal override TermStore OwningStore { get { return group.TermStore; } }
        public TermStore TermStore { get { return group.TermStore; } }
        public override TermSet TermSetOwner { get { return this; } }
        public Group Group { get { return group; } }
        public string Description { get; set; }
        public string Contact { get; set; }
        public bool IsOpenForTermCreation { get; set; }
        public IList<string> Stakeholders { get; private set; }
        public TermCollection GetAllTerms() { return new TermCollection(AllTermsList()); }
        public Term GetTerm(Guid id) { return AllTermsList().FirstOrDefault(t => t.Id == id); }
        public TermCollection GetTerms(string termLabel, bool trimUnavailable) { return new TermCollection(AllTermsList().Where(t => string.Equals(t.Name, termLabel, StringComparison.OrdinalIgnoreCase))); }
    }

    public partial class Term : TermSetItem
    {
        readonly TermSet termSet;
        internal Term(TermSet termSet, Term parent, string name) : base(name)
        {
            this.termSet = termSet; Parent = parent;
            LabelList = new List<Label> { new Label(this, name, 1033, true) };
            Description = "";
        }
        internal readonly List<Label> LabelList;
        internal override TermStore OwningStore { get { return termSet.TermStore; } }
        public TermStore TermStore { get { return termSet.TermStore; } }
        public override TermSet TermSetOwner { get { return termSet; } }
        public TermSet TermSet { get { return termSet; } }
        public TermSetCollection TermSets { get { return new TermSetCollection(new[] { termSet }); } }
        public Term Parent { get; private set; }
        public bool IsRoot { get { return Parent == null; } }
        public bool IsDeprecated { get; set; }
        public bool IsReused { get; set; }
        public bool IsSourceTerm { get { return true; } }
        public bool IsKeyword { get; set; }
        public bool IsPinned { get; set; }
        public string Description { get; set; }
        public int TermsCount { get { return TermList.Count; } }
        public LabelCollection Labels { get { return new LabelCollection(LabelList); } }
        public string GetDefaultLabel(int lcid) { Label l = LabelList.FirstOrDefault(x => x.IsDefaultForLanguage && x.Language == lcid) ?? LabelList.First(); return l.Value; }
        public string GetDescription(int lcid) { return Description; }
        public string GetDescription() { return Description; }
        public string GetPath() { return Parent == null ? Name : Parent.GetPath() + ";" + Name; }
        public string GetPath(int lcid) { return GetPath(); }
        public Label CreateLabel(string labelName, int lcid, bool isDefault) { var l = new Label(this, labelName, lcid, isDefault); LabelList.Add(l); return l; }
        public IDictionary<string, string> LocalCustomProperties { get { return CustomProperties; } }
    }

    public partial class Label
    {
        readonly Term term;
        internal Label(Term term, string value, int lcid, bool isDefault) { this.term = term; Value = value; Language = lcid; IsDefaultForLanguage = isDefault; }
        public string Value { get; set; }
        public int Language { get; set; }
        public bool IsDefaultForLanguage { get; set; }
        public Term Term { get { return term; } }
        public override string ToString() { return Value; }
    }

    public abstract partial class TaxonomyItemCollection<T> : SPTypedCollection<T> where T : class
    {
        protected TaxonomyItemCollection(IEnumerable<T> items) : base(items) { }
    }

    public partial class TermStoreCollection : TaxonomyItemCollection<TermStore>
    {
        internal TermStoreCollection(IEnumerable<TermStore> items) : base(items) { }
        public TermStore this[string name] { get { return Find(s => Same(s.Name, name)); } }
        public TermStore this[Guid id] { get { return Find(s => s.Id == id); } }
        /// <summary>Creates a term store in the farm (stand-in helper for tests and the farm loader).</summary>
        public static TermStore AddToFarm(string name)
        {
            var store = new TermStore(name);
            SPFarm.Local.TermStoreList.Add(store);
            return store;
        }
    }

    public partial class GroupCollection : TaxonomyItemCollection<Group>
    {
        internal GroupCollection(IEnumerable<Group> items) : base(items) { }
        public Group this[string name] { get { return Find(s => Same(s.Name, name)); } }
        public Group this[Guid id] { get { return Find(s => s.Id == id); } }
    }

    public partial class TermSetCollection : TaxonomyItemCollection<TermSet>
    {
        internal TermSetCollection(IEnumerable<TermSet> items) : base(items) { }
        public TermSet this[string name] { get { return Find(s => Same(s.Name, name)); } }
        public TermSet this[Guid id] { get { return Find(s => s.Id == id); } }
    }

    public partial class TermCollection : TaxonomyItemCollection<Term>
    {
        internal TermCollection(IEnumerable<Term> items) : base(items) { }
        public Term this[string name] { get { return Find(s => Same(s.Name, name)); } }
        public Term this[Guid id] { get { return Find(s => s.Id == id); } }
    }

    public partial class LabelCollection : SPTypedCollection<Label>
    {
        internal LabelCollection(IEnumerable<Label> items) : base(items) { }
        public Label this[string value] { get { return Find(l => Same(l.Value, value)); } }
    }

    public partial class TaxonomyField : SPField
    {
        public TaxonomyField(SPFieldCollection fields, string fieldName) : base(fields, "TaxonomyFieldType", fieldName) { Type = SPFieldType.Invalid; }
        public TaxonomyField(SPFieldCollection fields, string typeName, string displayName) : base(fields, typeName, displayName) { Type = SPFieldType.Invalid; }
        public Guid SspId { get; set; }
        public Guid TermSetId { get; set; }
        public Guid AnchorId { get; set; }
        public bool AllowMultipleValues { get; set; }
        public bool IsKeyword { get; set; }
        public bool Open { get; set; }
        public bool CreateValuesInEditForm { get; set; }
        public Guid TextField { get; set; }
    }

    public partial class TaxonomyFieldValue
    {
        public TaxonomyFieldValue(string value)
        {
            // "Label|TermGuid" or "WssId;#Label|TermGuid"
            string v = value ?? "";
            int hash = v.IndexOf(";#", StringComparison.Ordinal);
            if (hash >= 0) { int wss; int.TryParse(v.Substring(0, hash), out wss); WssId = wss; v = v.Substring(hash + 2); }
            int bar = v.LastIndexOf('|');
            Label = bar >= 0 ? v.Substring(0, bar) : v;
            TermGuid = bar >= 0 ? v.Substring(bar + 1) : "";
        }
        public TaxonomyFieldValue(SPField field) { Label = ""; TermGuid = ""; }
        public string Label { get; set; }
        public string TermGuid { get; set; }
        public int WssId { get; set; }
        public override string ToString() { return Label + "|" + TermGuid; }
    }

    public partial class TaxonomyFieldValueCollection : List<TaxonomyFieldValue>
    {
        public TaxonomyFieldValueCollection(string fieldValue)
        {
            string[] parts = (fieldValue ?? "").Split(new[] { ";#" }, StringSplitOptions.None);
            for (int i = 0; i + 1 < parts.Length; i += 2) Add(new TaxonomyFieldValue(parts[i] + ";#" + parts[i + 1]));
            if (parts.Length == 1 && parts[0].Length > 0) foreach (string p in parts[0].Split(';')) Add(new TaxonomyFieldValue(p));
        }
        public TaxonomyFieldValueCollection(SPField field) { }
    }
}
