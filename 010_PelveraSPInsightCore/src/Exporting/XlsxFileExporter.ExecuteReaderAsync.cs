/*
 * Opens a SQL connection, runs the query as plain text and returns the reader; CloseConnection
 * makes disposing that reader also close the connection.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Threading.Tasks;


namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxFileExporter : IDisposable
    {
        private async Task<SqlDataReader> ExecuteReaderAsync(string query)
        {
            SqlConnection connection = new SqlConnection(this.connectionString);
            SqlCommand command = new SqlCommand(query, connection);
            try
            {
                await connection.OpenAsync();
                command.CommandType = CommandType.Text;
                return await command.ExecuteReaderAsync(CommandBehavior.CloseConnection);
            }
            catch
            {
                // If opening or executing fails, no reader owns the connection yet, so it is
                // disposed here before the exception is rethrown.
                connection.Dispose();
                throw;
            }
        }
    }
}
