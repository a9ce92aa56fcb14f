using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SqlClient;
using System.Reflection;
using System.Threading.Tasks;

using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Reads one job's rows of a report table into rows of the report's view type T. The table is
    /// the one of the record type T is built from (the parameter of T's constructor), the columns
    /// are the select list the result page built ("[Name] as [Display Name]", ...), and each
    /// column is set on the property of T whose name or display name it carries.
    /// </summary>
    public class BindWorkSite<T>
    {
        private readonly int jobId;
        private readonly string columns;
        private readonly string orderBy;
        private readonly string direction;
        private readonly int maxRecords;

        public List<T> MData { get; private set; }

        public BindWorkSite(int jobId, string taskPath, System.Windows.Controls.Page viewResult, ReportType reportType, string columns, string orderBy, string direction, int maxRecords, EvalTypeEnum evalType)
        {
            this.jobId = jobId;
            this.columns = columns;
            this.orderBy = orderBy;
            this.direction = direction;
            this.maxRecords = maxRecords;
            MData = new List<T>();
        }

        public async Task Connect()
        {
            ConstructorInfo constructor = null;
            foreach (ConstructorInfo candidate in typeof(T).GetConstructors())
            {
                if (candidate.GetParameters().Length == 1)
                {
                    constructor = candidate;
                }
            }
            string table = constructor.GetParameters()[0].ParameterType.Name;
            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(T));
            string query = "select top (@maxRecords) " + columns + " from [" + table + "] where jobId = @jobId order by [" + orderBy + "] " + (direction == "DESC" ? "DESC" : "ASC");

            using (SqlConnection connection = new SqlConnection(new DBConnectionString().GetConnectionString()))
            {
                await connection.OpenAsync();
                using (SqlCommand command = new SqlCommand(query, connection))
                {
                    command.Parameters.AddWithValue("@maxRecords", maxRecords);
                    command.Parameters.AddWithValue("@jobId", jobId);
                    using (SqlDataReader reader = await command.ExecuteReaderAsync())
                    {
                        while (await reader.ReadAsync())
                        {
                            T row = (T)constructor.Invoke(new object[] { null });
                            for (int i = 0; i < reader.FieldCount; i++)
                            {
                                string name = reader.GetName(i);
                                foreach (PropertyDescriptor property in properties)
                                {
                                    if (!property.IsReadOnly && !reader.IsDBNull(i) && (property.Name == name || property.DisplayName == name))
                                    {
                                        Type type = Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType;
                                        property.SetValue(row, Convert.ChangeType(reader.GetValue(i), type));
                                    }
                                }
                            }
                            MData.Add(row);
                        }
                    }
                }
            }
        }
    }
}
