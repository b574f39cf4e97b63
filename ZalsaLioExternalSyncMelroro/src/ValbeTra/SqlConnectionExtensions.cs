/*
 * Extension methods that run one SQL command on an already open SqlConnection, for a reader, a row
 * count or a single value. Each builds a SqlCommand bound to the connection, adds any parameters
 * and executes it; a null parameter array means no parameters.
 */
using System.Data.SqlClient;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public static class SqlConnectionExtensions
    {
        public static SqlDataReader ExecuteReader(this SqlConnection sqlConnection, string sql, params SqlParameter[] parameters)
        {
            // CommandTimeout 0 makes ADO.NET wait without limit, so the client never cuts off a
            // long-running command.
            var sqlCommand = new SqlCommand(sql, sqlConnection)
            {
                CommandTimeout = 0
            };

            if (parameters != null)
            {
                sqlCommand.Parameters.AddRange(parameters);
            }

            // The reader stays tied to the connection, so callers must finish reading before
            // closing it, as the repository does.
            return sqlCommand.ExecuteReader();
        }

        public static int ExecuteNonQuery(this SqlConnection sqlConnection, string sql, params SqlParameter[] parameters)
        {
            var sqlCommand = new SqlCommand(sql, sqlConnection)
            {
                CommandTimeout = 0
            };

            if (parameters != null)
            {
                sqlCommand.Parameters.AddRange(parameters);
            }

            return sqlCommand.ExecuteNonQuery();
        }

        public static object? ExecuteScalar(this SqlConnection sqlConnection, string sql, params SqlParameter[] parameters)
        {
            var sqlCommand = new SqlCommand(sql, sqlConnection)
            {
                CommandTimeout = 0
            };

            if (parameters != null)
            {
                sqlCommand.Parameters.AddRange(parameters);
            }

            return sqlCommand.ExecuteScalar();
        }
    }
}
