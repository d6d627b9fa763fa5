// Stand-in for SQL Server Management Objects (SMO): the served SMO takes another SqlConnection type
// and cannot load under Mono, so this holds only Server, ServerConnection and ExecuteNonQuery.
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Text.RegularExpressions;

namespace Microsoft.SqlServer.Management.Common
{
    public class ServerConnection
    {
        private readonly SqlConnection connection;

        public ServerConnection(SqlConnection sqlConnection)
        {
            connection = sqlConnection;
        }

        /// <summary>Runs the script batch by batch; a line holding only GO ends a batch.</summary>
        public int ExecuteNonQuery(string sqlCommand)
        {
            if (connection.State != ConnectionState.Open) connection.Open();
            int affected = 0;
            var batch = new StringBuilder();
            foreach (string line in (sqlCommand + "\nGO").Split('\n'))
            {
                if (!Regex.IsMatch(line, @"^\s*GO\s*$", RegexOptions.IgnoreCase))
                {
                    batch.Append(line).Append('\n');
                    continue;
                }
                if (batch.ToString().Trim().Length > 0)
                {
                    using (var command = new SqlCommand(batch.ToString(), connection))
                        affected += Math.Max(0, command.ExecuteNonQuery());
                }
                batch.Clear();
            }
            return affected;
        }
    }
}

namespace Microsoft.SqlServer.Management.Smo
{
    using Microsoft.SqlServer.Management.Common;

    public class Server
    {
        public Server(ServerConnection serverConnection)
        {
            ConnectionContext = serverConnection;
        }

        public ServerConnection ConnectionContext { get; }
    }
}
