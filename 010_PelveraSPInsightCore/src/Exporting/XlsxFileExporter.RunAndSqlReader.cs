/*
 * Opens forward-only readers for a query over the shared connectionString, one through OLE DB
 * synchronously and one through SqlClient asynchronously. Each call opens its own connection and
 * ties its lifetime to the returned reader, so the caller owns the reader.
 */
using System;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading.Tasks;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Data;

namespace Pelvera.SPInsight.Core.Exporting
{
        public partial class XlsxFileExporter : IDisposable
        {

        private OleDbDataReader Run(string query)
        {
            OleDbConnection connection = new OleDbConnection(connectionString);
            OleDbCommand command = new OleDbCommand(query, connection);

            connection.Open();
            command.CommandType = CommandType.Text;
            // CloseConnection makes disposing the reader close this connection.
            var reader = command.ExecuteReader(CommandBehavior.CloseConnection);
            return reader;

        }
        public async Task<SqlDataReader> SqlReader(string query)
        {
            var sqlcon = new SqlConnection(connectionString);
            try
            {
                await sqlcon.OpenAsync();
                var reader = await new SqlCommand(query, sqlcon).ExecuteReaderAsync(CommandBehavior.CloseConnection);
                return reader;
            }
            catch
            {
                // No reader exists yet to close the connection, so it is disposed here before
                // rethrowing.
                sqlcon.Dispose();
                throw;
            }
        }
     
        
    }
}
