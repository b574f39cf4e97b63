/*
 * Reads a termination date from the meta_setting table and writes it to every company row that
 * does not already hold it. Once that date is today or earlier, it also sets int_status to 0 on
 * every external_sync_config row that is not already 0. Run opens one connection and passes it to
 * the static helpers in a fixed order: read the date, update companies, then disable configs only
 * if the date has been reached. Each command gets the same one-hour timeout through Command. The
 * resulting row counts are written to the MaintenanceLog.
 */
using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Threading.Tasks;
using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ExternalSyncConfigTerminationDate
{
    public class ExternalSyncConfigTerminationDateStep : IExternalSyncConfigTerminationDateStep
    {
        const int TIMEOUT_IN_SECONDS = 3600;

        readonly ISystemOptions _systemOptions;

        public ExternalSyncConfigTerminationDateStep(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public string Name => "ExternalSyncConfigTerminationDate";

        public async Task Run(MaintenanceLog log)
        {
            using (var connection = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                await connection.OpenAsync().ConfigureAwait(false);

                var terminationDate = await GetTerminationDate(connection).ConfigureAwait(false);
                // A missing row or a blank value comes back as null, so the step ends here and
                // neither table is touched.
                if (terminationDate == null)
                {
                    log.Line("meta_setting 'system_termination_date' is not set. Nothing to do.");
                    return;
                }

                // The company update runs before the date check, so companies receive the date
                // even when it lies in the future. For example, a date of 2030-01-01 checked today
                // updates the companies but leaves external_sync_config unchanged.
                var companiesUpdatedCount = await UpdateCompaniesTerminationDate(connection, terminationDate.Value)
                    .ConfigureAwait(false);
                // GetTerminationDate has already removed the time part, so the comparison is by
                // day, and a date equal to today counts as reached.
                if (terminationDate.Value > DateTime.Today)
                {
                    log.Line($"Termination date {terminationDate.Value:yyyy-MM-dd} not yet reached.");
                    log.Line($"Companies updated: {companiesUpdatedCount}");
                    return;
                }

                var disabled = await DisableExternalSyncConfigs(connection).ConfigureAwait(false);

                log.Line($"Termination date {terminationDate.Value:yyyy-MM-dd} was reached.");
                log.Line($"ExternalSyncConfigs disabled: {disabled}");
                log.Line($"Companies updated: {companiesUpdatedCount}");
            }
        }

        /// <summary>
        /// An unparseable value throws ConfigurationErrorsException, which aborts Run instead of
        /// treating the setting as unset. TryParse follows the current culture's date rules.
        /// </summary>
        static async Task<DateTime?> GetTerminationDate(SqlConnection connection)
        {
            const string sql =
                "select str_value from meta_setting where str_property = 'system_termination_date'";

            string value;
            using (var command = Command(connection, sql))
                value = (string)await command.ExecuteScalarAsync().ConfigureAwait(false);

            if (string.IsNullOrWhiteSpace(value))
                return null;

            if (DateTime.TryParse(value, out var date))
                return date.Date;

            throw new ConfigurationErrorsException($"meta_setting 'system_termination_date' has an invalid date: '{value}'");
        }

        static async Task<int> UpdateCompaniesTerminationDate(SqlConnection connection, DateTime date)
        {
            // The where clause skips rows that already hold the date, so @@ROWCOUNT counts only
            // companies that actually changed, and a rerun with the same date reports 0.
            const string sql = "update company set time_terminationdate = @date " +
                               "where time_terminationdate is null or time_terminationdate <> @date; select @@ROWCOUNT";

            using (var command = Command(connection, sql))
            {
                // SqlDbType.Date sends only the day, which matches the day-level comparison in the
                // where clause.
                command.Parameters.Add("@date", SqlDbType.Date).Value = date.Date;
                return (int)await command.ExecuteScalarAsync().ConfigureAwait(false);
            }
        }

        static async Task<int> DisableExternalSyncConfigs(SqlConnection connection)
        {
            // Null statuses count as not disabled. Rows already at 0 are skipped, so the reported
            // count covers only configs switched off on this run.
            const string sql =
                "update external_sync_config set int_status = 0 where int_status is null or int_status <> 0; select @@ROWCOUNT";

            using (var command = Command(connection, sql))
                return (int)await command.ExecuteScalarAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Every command runs on the caller's open connection with the one-hour timeout.
        /// </summary>
        static SqlCommand Command(SqlConnection connection, string sql) =>
            new SqlCommand(sql, connection) { CommandTimeout = TIMEOUT_IN_SECONDS };
    }
}
