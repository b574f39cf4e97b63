using System;
using System.Data.SqlClient;
using System.Globalization;
using System.Threading.Tasks;

using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance
{
    /// <summary>
    /// Stores the last start of the run in the meta_setting 'database_maintenance_last_run'.
    /// </summary>
    /// <remarks>
    /// Two instances of this service may run, so the claim takes UPDLOCK/HOLDLOCK and only the
    /// first instance leaves the row with its timestamp; the second one finds today's date and skips.
    /// The maintenance must not run twice in the same window.
    ///
    /// The UPDATE compares LEFT(str_value, 10) with today's date. An old or malformed value is overwritten.
    /// </remarks>
    public class LastRunRepository(ISystemOptions systemOptions) : ILastRunRepository
    {
        /// <summary>
        /// Name of the meta_setting row that holds the day's claim.
        /// </summary>
        public const string Property = "database_maintenance_last_run";
        /// <summary>
        /// The value starts with yyyy-MM-dd, so LEFT(str_value, 10) is the day. Comparing those
        /// strings as text then matches date order.
        /// </summary>
        public const string Format = "yyyy-MM-dd HH:mm:ss";
        public const string Description = "Last start of the nightly database maintenance of zalsalio (MELRORO-7661).";

        /// <summary>
        /// One transaction: create the row if it does not exist (HOLDLOCK, so that only one instance does create it),
        /// lock it (UPDLOCK/HOLDLOCK) and store the moment ONLY when the current value does not carry today's date.
        /// Returns the number of updated rows: 1 when this instance won, 0 when another one did.
        /// </summary>
        private const string CLAIM_SQL = @"
set xact_abort on

begin transaction

if not exists (select 1 from meta_setting with (updlock, holdlock) where str_property = @property)
    insert into meta_setting (str_property, str_value, time_created, time_modified, int_fieldtype, str_description)
    values (@property, '', getdate(), getdate(), '1', @description)

update  meta_setting
set     str_value = @value,
        time_modified = getdate()
where   str_property = @property
        and (   str_value is null
             or str_value not like '[0-9][0-9][0-9][0-9]-[0-9][0-9]-[0-9][0-9]%'
             or left(str_value, 10) < @day)

select @@rowcount

commit transaction";

        /// <inheritdoc />
        public async Task<bool> TryClaim(DateTime start)
        {
            // A new connection per claim. The transaction and its locks end with the batch.
            using var connection = new SqlConnection(systemOptions.DatabaseConnectionString);
            await connection.OpenAsync().ConfigureAwait(false);

            using var command = new SqlCommand(CLAIM_SQL, connection);

            command.Parameters.AddWithValue("@property", Property);
            // The invariant culture keeps the digits and separators matching the LIKE pattern in
            // CLAIM_SQL.
            command.Parameters.AddWithValue("@value", start.ToString(Format, CultureInfo.InvariantCulture));
            // Example: with @day equal to the first 10 characters of @value, a stored value from
            // an earlier day compares lower and is overwritten. A value from today is equal, so it
            // is left alone.
            command.Parameters.AddWithValue("@day", start.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
            command.Parameters.AddWithValue("@description", Description);

            // The final select returns @@rowcount of the UPDATE: 1 when this instance stored the
            // start, 0 when today's date was already there.
            return Convert.ToInt32(await command.ExecuteScalarAsync().ConfigureAwait(false)) > 0;
        }
    }
}
