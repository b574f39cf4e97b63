/*
 * Deactivates GPS units whose contract end date has passed. Run opens one SQL connection and
 * selects every undeleted, enabled unit with a non-empty time_contract_end on or before today. It
 * then sets each unit's int_status to 0 by id on that same connection, and logs the count and one
 * line per unit. All commands share a 3600-second timeout through Command.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Threading.Tasks;

using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.GpsUnitDeactivationDate
{
    public class GpsUnitDeactivationDateStep(ISystemOptions systemOptions) : IGpsUnitDeactivationDateStep
    {
        public string Name => "GpsUnitDeactivationDate";
        /// <summary>
        /// One-hour timeout, applied through Command to the select and to every update.
        /// </summary>
        private const int TIMEOUT_IN_SECONDS = 3600;

        private class GpsUnit
        {
            public int Id { get; set; }
            public string Imei { get; set; }
        }

        public async Task Run(MaintenanceLog log)
        {
            using var connection = new SqlConnection(systemOptions.DatabaseConnectionString);

            await connection.OpenAsync().ConfigureAwait(false);

            // SelectGpsUnits reads the whole list and disposes its reader before any update runs.
            // A SqlConnection allows only one open reader at a time unless multiple active result
            // sets are enabled.
            var gpsUnits = SelectGpsUnits(connection, DateTime.Today);

            log.Line($"GpsUnits to deactivate: {gpsUnits.Count}");

            // Each unit is updated by its own statement, with no transaction. If an update fails
            // part-way, the earlier units stay deactivated and the exception ends the step.
            foreach (var gpsUnit in gpsUnits)
            {
                DisableGpsUnit(connection, gpsUnit.Id);

                log.Line($"GpsUnit ID={gpsUnit.Id} Imei='{gpsUnit.Imei}' deactivated.");
            }
        }

        /// <summary>
        /// Disables a GpsUnit whose contract has ended and that is still enabled
        /// (int_status = 1, not deleted).
        ///
        /// int_status is a Status: 0 means Disabled, 1 means Enabled.
        /// Deactivating the unit sets int_status to 0 only; time_contract_end is left
        /// untouched.
        /// </summary>
        private static void DisableGpsUnit(SqlConnection connection, int id)
        {
            using var command = Command(connection, "update GpsUnit set int_status = 0 where id = @id");

            command.Parameters.Add("@id", SqlDbType.Int).Value = id;

            command.ExecuteNonQuery();
        }

        private static List<GpsUnit> SelectGpsUnits(SqlConnection connection, DateTime today)
        {
            var result = new List<GpsUnit>();

            using var command = Command(connection, SelectGpsUnitsQuery());

            // Only the date part is passed, so a contract ending today at 00:00 is selected. One
            // ending today at 15:00 is later than @today and waits until tomorrow's run.
            command.Parameters.Add("@today", SqlDbType.DateTime2).Value = today.Date;

            using var reader = command.ExecuteReader();

            while (reader.Read())
            {
                // Columns are read by position in the select order: 0 is id and 1 is str_imei. A
                // NULL str_imei would make GetString throw.
                result.Add(new GpsUnit
                {
                    Id    = reader.GetInt32(0),
                    Imei  = reader.GetString(1),
                });
            }

            return result;
        }

        private static string SelectGpsUnitsQuery()
        {
            // isnull treats a missing deleted flag as not deleted and a missing status as 0, so
            // rows with NULL int_status are never selected. The len check drops NULL or empty end
            // dates before the cast.
            return @"
select      u.id,
            u.str_imei
from        gpsunit     u
where       isnull(u.int_deleted, 0) = 0
            and isnull(u.int_status, 0) = 1
            and len(isnull(time_contract_end, '')) > 0
            and cast(u.time_contract_end as datetime2) <= @today";
        }

        private static SqlCommand Command(SqlConnection connection, string sql)
        {
            return new SqlCommand(sql, connection)
            {
                CommandTimeout = TIMEOUT_IN_SECONDS,
            };
        }
    }
}
