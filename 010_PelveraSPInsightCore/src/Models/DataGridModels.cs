namespace Pelvera.SPInsight.Core.Models
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Reflection;
    using Pelvera.SPInsight.Core.Common;
    using Pelvera.SPInsight.Core.Models.DataModels;

    /// <summary>
    /// The grid and tree models that XlsxExporter turns into sheets: the scanned records of one
    /// type for a job, as a table with one column per stored value. A unique id narrows the table
    /// to that record when it names one.
    /// </summary>
    public abstract class DataGridModelBase<T> where T : class
    {
        protected EvalTypeEnum sourceLicenseType = EvalTypeEnum.Eval;
        protected EvalTypeEnum targetLicenseType = EvalTypeEnum.Eval;

        protected DataGridModelBase() { }

        protected DataGridModelBase(EvalTypeEnum entity1LicenseType, EvalTypeEnum entity2LicenseType)
        {
            sourceLicenseType = entity1LicenseType;
            targetLicenseType = entity2LicenseType;
        }

        /// <summary>The records of the job, read from the product database.</summary>
        protected abstract List<T> Records(SharePointContext context, int jobId);

        protected abstract int UniqueIdOf(T record);

        public DataTable DataTableForExport(int? uniqueId, int jobId, bool isEvaluation)
        {
            using (SharePointContext context = new SharePointContext())
            {
                List<T> records = Records(context, jobId);
                if (uniqueId.HasValue && records.Any(r => UniqueIdOf(r) == uniqueId.Value))
                {
                    records = records.Where(r => UniqueIdOf(r) == uniqueId.Value).ToList();
                }
                return ToDataTable(records);
            }
        }

        public DataTable DataTableForSummaryExport(int? uniqueId, int jobId, int? parentUniqueId, bool isContainer, bool isLibrary, bool isTreeStructure)
        {
            return DataTableForExport(isContainer ? null : uniqueId, jobId, sourceLicenseType == EvalTypeEnum.Eval);
        }

        public DataTable DataTableForSummaryExport(int? uniqueId, int jobId)
        {
            return DataTableForExport(uniqueId, jobId, sourceLicenseType == EvalTypeEnum.Eval);
        }

        internal static DataTable ToDataTable(IEnumerable<T> records)
        {
            DataTable table = new DataTable(typeof(T).Name);
            List<PropertyInfo> columns = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Where(p => p.GetIndexParameters().Length == 0 && IsPlain(p.PropertyType)).ToList();
            foreach (PropertyInfo column in columns)
            {
                table.Columns.Add(column.Name, Nullable.GetUnderlyingType(column.PropertyType) ?? column.PropertyType);
            }
            foreach (T record in records)
            {
                table.Rows.Add(columns.Select(c => c.GetValue(record, null) ?? DBNull.Value).ToArray());
            }
            return table;
        }

        private static bool IsPlain(Type type)
        {
            Type plain = Nullable.GetUnderlyingType(type) ?? type;
            return plain.IsPrimitive || plain.IsEnum || plain == typeof(string) || plain == typeof(Guid) || plain == typeof(DateTime) || plain == typeof(decimal);
        }
    }

    public class FarmDataGridModel : DataGridModelBase<Farm>
    {
        public FarmDataGridModel() { }
        public FarmDataGridModel(EvalTypeEnum entity1LicenseType, EvalTypeEnum entity2LicenseType) : base(entity1LicenseType, entity2LicenseType) { }
        protected override List<Farm> Records(SharePointContext context, int jobId) { return context.Farms.Where(f => f.JobId == jobId).ToList(); }
        protected override int UniqueIdOf(Farm record) { return record.uniqueId; }
    }

    public class WebApplicationDataGridModel : DataGridModelBase<WebApplication>
    {
        /// <summary>Whether the last web application table read held any web application.</summary>
        public static bool IsAnyWebApplication { get; set; }

        public WebApplicationDataGridModel() { }
        public WebApplicationDataGridModel(EvalTypeEnum entity1LicenseType, EvalTypeEnum entity2LicenseType) : base(entity1LicenseType, entity2LicenseType) { }

        protected override List<WebApplication> Records(SharePointContext context, int jobId)
        {
            List<WebApplication> records = context.WebApplications.Where(w => w.JobId == jobId).ToList();
            IsAnyWebApplication = records.Count > 0;
            return records;
        }

        protected override int UniqueIdOf(WebApplication record) { return record.uniqueId; }
    }

    public class SiteCollectionDataGridModel : DataGridModelBase<SiteCollection>
    {
        public SiteCollectionDataGridModel() { }
        public SiteCollectionDataGridModel(EvalTypeEnum entity1LicenseType, EvalTypeEnum entity2LicenseType) : base(entity1LicenseType, entity2LicenseType) { }
        protected override List<SiteCollection> Records(SharePointContext context, int jobId) { return context.SiteCollections.Where(s => s.JobId == jobId).ToList(); }
        protected override int UniqueIdOf(SiteCollection record) { return record.uniqueId; }
    }

    public class WebDataGridModel : DataGridModelBase<Web>
    {
        public WebDataGridModel() { }
        public WebDataGridModel(EvalTypeEnum entity1LicenseType, EvalTypeEnum entity2LicenseType) : base(entity1LicenseType, entity2LicenseType) { }
        protected override List<Web> Records(SharePointContext context, int jobId) { return context.Webs.Where(w => w.JobId == jobId).ToList(); }
        protected override int UniqueIdOf(Web record) { return record.uniqueId; }
    }

    public class ListDataGridModel : DataGridModelBase<List>
    {
        public ListDataGridModel() { }
        public ListDataGridModel(EvalTypeEnum entity1LicenseType, EvalTypeEnum entity2LicenseType) : base(entity1LicenseType, entity2LicenseType) { }
        protected override List<List> Records(SharePointContext context, int jobId) { return context.Lists.Where(l => l.JobId == jobId).ToList(); }
        protected override int UniqueIdOf(List record) { return record.uniqueId; }

        /// <summary>The inventory of the job: every list and library it scanned.</summary>
        public DataTable DataTableForInventoryExport(int? uniqueId, int jobId, bool isEvaluation)
        {
            return DataTableForExport(null, jobId, isEvaluation);
        }
    }

    /// <summary>The stored values of one scanned site, one row per value, for the data-loss report.</summary>
    public class NodeAttributesDataGridModel
    {
        public DataTable DataTableForDataLossReports(int? uniqueId, int jobId, bool isEvaluation)
        {
            DataTable table = new DataTable("NodeAttributes");
            table.Columns.Add("Attribute");
            table.Columns.Add("Value");
            using (SharePointContext context = new SharePointContext())
            {
                Web web = context.Webs.FirstOrDefault(w => w.JobId == jobId && w.uniqueId == uniqueId);
                if (web != null)
                {
                    DataTable values = DataGridModelBase<Web>.ToDataTable(new[] { web });
                    foreach (DataColumn column in values.Columns)
                    {
                        table.Rows.Add(column.ColumnName, Convert.ToString(values.Rows[0][column]));
                    }
                }
            }
            return table;
        }
    }

    public class TreeViewNodeWebApplicationModel : WebApplicationDataGridModel { }

    public class TreeViewNodeSiteCollectionModel : SiteCollectionDataGridModel { }

    public class TreeViewNodeWebModel : WebDataGridModel { }

    /// <summary>The lists of the job that are not document libraries.</summary>
    public class TreeViewNodeListModel : ListDataGridModel
    {
        protected override List<List> Records(SharePointContext context, int jobId)
        {
            return base.Records(context, jobId).Where(l => l.BaseType != "DocumentLibrary").ToList();
        }
    }

    /// <summary>The document libraries of the job.</summary>
    public class TreeViewNodeLibraryModel : ListDataGridModel
    {
        protected override List<List> Records(SharePointContext context, int jobId)
        {
            return base.Records(context, jobId).Where(l => l.BaseType == "DocumentLibrary").ToList();
        }
    }
}
