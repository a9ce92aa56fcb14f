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
    /// the one of the record type T is built from (the parameter of T's constructor); each row's
    /// columns are set on the record's properties of the same name, and T is built from the record.
    /// </summary>
    public class BindWorkSite<T>
    {
        private readonly int jobId;
        private readonly string orderBy;
        private readonly string direction;
        private readonly int maxRecords;

        public List<T> MData { get; private set; }

        public BindWorkSite(int jobId, string taskPath, System.Windows.Controls.Page viewResult, ReportType reportType, string columns, string orderBy, string direction, int maxRecords, EvalTypeEnum evalType)
        {
            this.jobId = jobId;
            this.orderBy = orderBy;
            this.direction = direction;
            this.maxRecords = maxRecords;
            MData = new List<T>();
        }

        public async Task Connect()
        {
            ConstructorInfo constructor = ReportResultDetails.GetRecordConstructor(typeof(T));
            Type recordType = constructor.GetParameters()[0].ParameterType;
            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(recordType);
            string query = "select top (@maxRecords) * from [" + recordType.Name + "] where jobId = @jobId order by [" + orderBy + "] " + (direction == "DESC" ? "DESC" : "ASC");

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
                            object record = Activator.CreateInstance(recordType);
                            ReportResultDetails.FillFromRow(record, properties, reader);
                            MData.Add((T)constructor.Invoke(new object[] { record }));
                        }
                    }
                }
            }
        }
    }
}
