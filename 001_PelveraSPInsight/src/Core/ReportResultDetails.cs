using System.ComponentModel;
using System.Data.SqlClient;
using System.Windows.Controls;

using Pelvera.SPInsight.Core.Common;

using Pelvera.SPInsight.Pages;

namespace Pelvera.SPInsight.Core
{
    public partial class ReportResultDetails
    {
        /// <summary>
        /// Selects which collected report is shown.
        /// </summary>
        internal ResultType resultType;
        /// <summary>
        /// Starts at zero, the first row of user-activity data.
        /// </summary>
        private int userActivityCurRowIndex = 0;
        private ListView reportResultListView;
        private GridView reportResultGridview;
        private Pelvera.SPInsight.Core.Exporting.XlsxExporter _xlsxExporter;
        private ViewResult view;
        /// <summary>
        /// The job whose rows are shown or exported.
        /// </summary>
        internal int nyeizZ;

        // The names the export, mail and publish windows use for the task, the result type and
        // the licence type.
        internal string taskName { get { return taskPath; } set { taskPath = value; } }
        internal string TaskName { get { return taskPath; } set { taskPath = value; } }
        internal ResultType typeOfResult { get { return resultType; } set { resultType = value; } }
        internal ResultType Type { get { return resultType; } set { resultType = value; } }
        internal EvalTypeEnum agentLicenseType { get { return evalType; } set { evalType = value; } }
        internal EvalTypeEnum agentlicenseType { get { return evalType; } set { evalType = value; } }
        internal EvalTypeEnum AgentLicenseType { get { return evalType; } set { evalType = value; } }

        /// <summary>
        /// ReportDictionary's maps of the report titles, built once.
        /// </summary>
        private static readonly Pelvera.SPInsight.Models.ReportDictionary reportDictionary = new Pelvera.SPInsight.Models.ReportDictionary();

        /// <summary>
        /// The view type that ReportDictionary lists for a report title, or null.
        /// </summary>
        public static System.Type GetReportViewType(string reportTitle)
        {
            System.Type viewType;
            reportDictionary._reportViews.TryGetValue(reportTitle.Trim(), out viewType);
            return viewType;
        }

        /// <summary>
        /// The table that holds a report title's rows (the record type its view is built from, the
        /// table 013's collectors write), or null for a title with no view.
        /// </summary>
        public static string GetReportTableName(string reportTitle)
        {
            System.Type viewType = GetReportViewType(reportTitle);
            if (viewType == null)
            {
                return null;
            }
            System.Reflection.ConstructorInfo constructor = GetRecordConstructor(viewType);
            return constructor == null ? null : constructor.GetParameters()[0].ParameterType.Name;
        }

        /// <summary>
        /// The constructor that builds a row view of viewType from one record of the report's table
        /// (its only parameter), or null.
        /// </summary>
        internal static System.Reflection.ConstructorInfo GetRecordConstructor(System.Type viewType)
        {
            foreach (System.Reflection.ConstructorInfo constructor in viewType.GetConstructors())
            {
                if (constructor.GetParameters().Length == 1)
                {
                    return constructor;
                }
            }
            return null;
        }

        /// <summary>
        /// Fills the fields of a report's row view (those the minimum fields Id and jobId leave) from
        /// the job's first row of the report's table (reportName), each from the column of its own
        /// name; a field with no such column keeps its value. Returns the view.
        /// </summary>
        object FillOtherFields(object reportView, string reportName)
        {
            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(reportView);
            using (SqlConnection connection = new SqlConnection(new Models.DataModels.DBConnectionString().GetConnectionString()))
            {
                connection.Open();
                SqlCommand command = new SqlCommand("select top 1 * from [" + reportName + "] where jobId = @jobId order by [Id]", connection);
                command.Parameters.AddWithValue("@jobId", nyeizZ);
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        FillFromRow(reportView, properties, reader);
                    }
                }
            }
            return reportView;
        }

        /// <summary>
        /// Sets each column of the reader's current row on the property of its own name among
        /// properties (those of record); a read-only property, or one whose column is missing or
        /// null, keeps its value.
        /// </summary>
        internal static void FillFromRow(object record, PropertyDescriptorCollection properties, SqlDataReader reader)
        {
            for (int i = 0; i < reader.FieldCount; i++)
            {
                PropertyDescriptor property = properties.Find(reader.GetName(i), true);
                if (property != null && !property.IsReadOnly && !reader.IsDBNull(i))
                {
                    property.SetValue(record, System.Convert.ChangeType(reader.GetValue(i), System.Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType));
                }
            }
        }
    }
}
