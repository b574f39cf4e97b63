/*
 * Runs the stored procedure dbo.RebuildIndexes with a one-hour timeout and reports each row it
 * returns. All rows are read into RebuildIndexesLog entries and the connection is closed, then the
 * count and one line per index are written to the step's log.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Threading.Tasks;

using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.RebuildIndexes
{
    public class RebuildIndexesStep(ISystemOptions systemOptions) : IRebuildIndexesStep
    {
        public string Name => "RebuildIndexes";

        public const int DefaultTimeoutInSeconds = 3600;

        public async Task Run(MaintenanceLog log)
        {
            var logs = new List<RebuildIndexesLog>();

            // The using block closes the connection before any logging, so writing the lines does
            // not keep it open.
            using (var connection = new SqlConnection(systemOptions.DatabaseConnectionString))
            {
                await connection.OpenAsync().ConfigureAwait(false);

                using var command = new SqlCommand("exec [dbo].[RebuildIndexes]", connection)
                {
                    CommandTimeout = DefaultTimeoutInSeconds,
                };

                using var reader = await command.ExecuteReaderAsync().ConfigureAwait(false);

                while (await reader.ReadAsync().ConfigureAwait(false))
                {
                    logs.Add(RebuildIndexesLog.From(reader));
                }
            }

            log.Line($"Indexes: {logs.Count}");

            foreach (var entry in logs)
            {
                // Fragmentation shows at most two decimals, so 37.456 prints as 37.46. Null fields
                // print as empty text.
                log.Line($"{entry.TableName}.{entry.IndexName}: fragmentation {entry.Fragmentation:0.##}, duration {entry.Duration}, command: {entry.Command}");
            }
        }
    }
}
