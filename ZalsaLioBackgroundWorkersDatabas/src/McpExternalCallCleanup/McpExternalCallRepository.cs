using System;
using System.Data;
using System.Data.SqlClient;
using System.Threading.Tasks;

using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.McpExternalCallCleanup
{
    /// <summary>
    /// Data access for the external-call cleanup. It reads the chatbot retention setting and
    /// deletes mcp_external_call rows in batches, and each call opens and disposes its own
    /// connection.
    /// </summary>
    public class McpExternalCallRepository(ISystemOptions systemOptions) : IMcpExternalCallRepository
    {
        const int TIMEOUT_IN_SECONDS = 600;
        /// <summary>
        /// Takes the row with the lowest id when the property appears more than once. With no row
        /// or a NULL value, the "as string" cast below returns null.
        /// </summary>
        const string RETENTION_SQL = "select top 1 str_value from meta_setting where str_property = 'chatbot_retention_days' order by id";
        const string DELETE_SQL = "delete top (@batch) from mcp_external_call where time_called < @before; select @@rowcount;";

        public async Task<string> GetRetentionValue()
        {
            using var connection = new SqlConnection(systemOptions.DatabaseConnectionString);

            using var command = new SqlCommand(RETENTION_SQL, connection) { CommandTimeout = TIMEOUT_IN_SECONDS };

            await connection.OpenAsync().ConfigureAwait(false);

            return await command.ExecuteScalarAsync().ConfigureAwait(false) as string;
        }

        public async Task<int> DeleteOlderThan(DateTime before, int batchSize)
        {
            using var connection = new SqlConnection(systemOptions.DatabaseConnectionString);

            using var command = new SqlCommand(DELETE_SQL, connection) { CommandTimeout = TIMEOUT_IN_SECONDS };

            command.Parameters.Add("@batch",  SqlDbType.Int).Value      = batchSize;
            // Sent as SQL datetime, which cannot hold dates before the year 1753.
            command.Parameters.Add("@before", SqlDbType.DateTime).Value = before;

            await connection.OpenAsync().ConfigureAwait(false);

            return Convert.ToInt32(await command.ExecuteScalarAsync().ConfigureAwait(false));
        }
    }
}
