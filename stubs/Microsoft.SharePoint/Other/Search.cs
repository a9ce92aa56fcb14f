// Stand-in for SharePoint Server search administration (Microsoft.Office.Server.Search.dll):
// search service applications with their schema (categories, crawled and managed properties),
// kept in memory by the farm.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;

namespace Microsoft.Office.Server.Search.Administration
{
    public partial class SearchService : SPService
    {
        public SearchService() { Name = "OSearch16"; }
        /// <summary>The farm's search service; created on first use.</summary>
        public static SearchService Service
        {
            get
            {
                SPFarm farm = SPFarm.Local;
                SearchService s = farm.Services.GetValue<SearchService>();
                if (s == null) { s = new SearchService(); farm.Services.Add(s); }
                return s;
            }
        }
        public SPServiceApplicationCollection SearchApplications { get { return Applications; } }
    }

    public partial class SearchServiceApplication : SPServiceApplication
    {
        public SearchServiceApplication() { SchemaStore = new SchemaData(); }
        public SearchServiceApplication(string name) : this() { Name = name; }
        internal SchemaData SchemaStore { get; private set; }
        public string SearchAdminDatabaseName { get; set; }
        public string DefaultSearchProvider { get; set; }
    }

    internal sealed partial class SchemaData
    {
        internal readonly List<Category> Categories = new List<Category>();
        internal readonly List<ManagedProperty> ManagedProperties = new List<ManagedProperty>();
        internal readonly List<Mapping> Mappings = new List<Mapping>();
        internal int NextPid = 1000;
    }

    public enum ManagedDataType { Unsupported = 0, Text = 1, Integer = 2, Decimal = 3, DateTime = 4, YesNo = 5, Binary = 6, Double = 7 }

    public partial class Schema
    {
        readonly SchemaData data;
        public Schema(SearchServiceApplication application) { data = application.SchemaStore; }
        public CategoryCollection AllCategories { get { return new CategoryCollection(data); } }
        public ManagedPropertyCollection AllManagedProperties { get { return new ManagedPropertyCollection(data); } }
    }

    public partial class Category
    {
        internal readonly SchemaData Data;
        internal readonly List<CrawledProperty> Crawled = new List<CrawledProperty>();
        internal Category(SchemaData data, string name, Guid propset) { Data = data; Name = name; Propset = propset; }
        public string Name { get; set; }
        public Guid Propset { get; private set; }
        public bool AutoCreateNewManagedProperties { get; set; }
        public bool DiscoverNewProperties { get; set; } = true;
        public bool MapToContents { get; set; }
        public int CrawledPropertyCount { get { return Crawled.Count; } }
        public IEnumerable<CrawledProperty> GetAllCrawledProperties() { return Crawled.ToList(); }
        public CrawledProperty CreateCrawledProperty(string propertyName, bool isNameEnum, Guid propset, int variantType)
        {
            var p = new CrawledProperty(this, propertyName, isNameEnum, propset, variantType);
            Crawled.Add(p);
            return p;
        }
    }

    public partial class CategoryCollection : SPTypedCollection<Category>
    {
        readonly SchemaData data;
        internal CategoryCollection(SchemaData data) : base(data.Categories) { this.data = data; }
        public Category this[string name] { get { return Find(c => Same(c.Name, name)); } }
        public Category this[Guid propset] { get { return Find(c => c.Propset == propset); } }
        public Category Create(string name, Guid propset) { var c = new Category(data, name, propset); data.Categories.Add(c); return AddItem(c); }
        public bool Contains(string name) { return this[name] != null; }
    }

    public partial class CrawledProperty
    {
        readonly Category category;
        internal CrawledProperty(Category category, string name, bool isNameEnum, Guid propset, int variantType)
        {
            this.category = category; Name = name; IsNameEnum = isNameEnum; Propset = propset; VariantType = variantType;
        }
        public string Name { get; private set; }
        public bool IsNameEnum { get; private set; }
        public Guid Propset { get; private set; }
        public int VariantType { get; private set; }
        public string CategoryName { get { return category.Name; } }
        public bool IsMappedToContents { get; set; }
        public bool IsMappedToAnyManagedProperty { get { return category.Data.Mappings.Any(m => m.CrawledProperty == this); } }
        public string Description { get; set; }
        public IEnumerable<ManagedProperty> GetMappedManagedProperties()
        {
            return category.Data.Mappings.Where(m => m.CrawledProperty == this).Select(m => m.ManagedProperty).ToList();
        }
        public void Update() { }
    }

    public partial class ManagedProperty
    {
        readonly SchemaData data;
        internal ManagedProperty(SchemaData data, string name, ManagedDataType type) { this.data = data; Name = name; ManagedType = type; PID = data.NextPid++; Description = ""; }
        public string Name { get; private set; }
        public int PID { get; private set; }
        public int ID { get { return PID; } }
        public string Description { get; set; }
        public ManagedDataType ManagedType { get; private set; }
        public bool Searchable { get; set; }
        public bool Queryable { get; set; }
        public bool Retrievable { get; set; }
        public bool Refinable { get; set; }
        public bool Sortable { get; set; }
        public bool SafeForAnonymous { get; set; }
        public bool HasMultipleValues { get; set; }
        public bool FullTextQueriable { get; set; }
        public bool EnabledForScoping { get; set; }
        public bool RespectPriority { get; set; }
        public bool RemoveDuplicates { get; set; }
        public bool TokenNormalization { get; set; }
        public bool IsReadOnly { get; set; }
        public bool DeleteDisallowed { get; set; }
        public bool NameNormalization { get; set; }
        public bool IncludeInMd5 { get; set; }
        public bool IncludeInAlertSignature { get; set; }
        public int FullTextIndex { get; set; }
        public short Context { get; set; }
        public bool MappingDisallowed { get; set; }
        public int MaxCharactersInPropertyStoreIndex { get; set; }
        public MappingCollection GetMappings() { return new MappingCollection(data.Mappings.Where(m => m.ManagedProperty == this)); }
        public IEnumerable<CrawledProperty> GetMappedCrawledProperties(int maxCount)
        {
            IEnumerable<CrawledProperty> all = data.Mappings.Where(m => m.ManagedProperty == this).Select(m => m.CrawledProperty);
            return (maxCount > 0 ? all.Take(maxCount) : all).ToList();
        }
        /// <summary>Maps a crawled property to this managed property (stand-in helper).</summary>
        public Mapping MapCrawledProperty(CrawledProperty crawledProperty)
        {
            var m = new Mapping(crawledProperty, this);
            data.Mappings.Add(m);
            return m;
        }
        public void Update() { }
    }

    public partial class ManagedPropertyCollection : SPTypedCollection<ManagedProperty>
    {
        readonly SchemaData data;
        internal ManagedPropertyCollection(SchemaData data) : base(data.ManagedProperties) { this.data = data; }
        public ManagedProperty this[string name] { get { return Find(p => Same(p.Name, name)); } }
        public bool Contains(string name) { return this[name] != null; }
        public ManagedProperty Create(string name, ManagedDataType type) { var p = new ManagedProperty(data, name, type); data.ManagedProperties.Add(p); return AddItem(p); }
    }

    public partial class Mapping
    {
        internal Mapping(CrawledProperty crawled, ManagedProperty managed) { CrawledProperty = crawled; ManagedProperty = managed; }
        internal CrawledProperty CrawledProperty { get; private set; }
        internal ManagedProperty ManagedProperty { get; private set; }
        public string CrawledPropertyName { get { return CrawledProperty.Name; } }
        public Guid CrawledPropset { get { return CrawledProperty.Propset; } }
        public int CrawledPropertyVariantType { get { return CrawledProperty.VariantType; } }
        public int ManagedPid { get { return ManagedProperty.PID; } }
    }

    public partial class MappingCollection : SPTypedCollection<Mapping>
    {
        internal MappingCollection(IEnumerable<Mapping> items) : base(items) { }
    }
}
