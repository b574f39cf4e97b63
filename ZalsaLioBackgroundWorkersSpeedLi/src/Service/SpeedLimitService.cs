/*
 * Runs one batch. It reads up to chunkSize gps rows that still have no speed limit and have
 * non-null, non-zero latitude and longitude, sends them to the speed limit lookup, and writes each
 * returned limit back to its row. GetCoordinates and SetSpeedLimits each open their own connection
 * from the system options, separate from the lookup's connection setting passed in. Rows the
 * lookup could not resolve keep a NULL speed limit, so a later pass selects them again. Database
 * failures in either step are rethrown wrapped in an exception whose message names that step.
 */
using ZalsaLio.BackgroundWorkers.SpeedLimit.Api;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.Core.Services.SystemConfiguration;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Service
{
    public class SpeedLimitService : ISpeedLimitService
    {
        private readonly ISpeedLimitApi _speedLimitApi;
        private readonly ISystemOptions _systemOptions;

        public SpeedLimitService(ISpeedLimitApi speedLimitApi,
            ISystemOptions systemOptions)
        {
            _speedLimitApi = speedLimitApi;
            _systemOptions = systemOptions;
        }

        /// <summary>
        /// A null connection setting throws before any database access. An empty batch returns
        /// without calling the lookup; for example, with chunkSize 1000 and 300 eligible rows, all
        /// 300 are looked up.
        /// </summary>
        public async Task ProcessCoordinatesAsync(IMetaSettingModelResult connectionString, int chunkSize)
        {
            if (connectionString == null)
            {
                throw new Exception("Meta setting for connection string to ISA database missing.");
            }

            var coordinates = (await GetCoordinates(chunkSize)).ToList();
            if(coordinates.None())
            {
                return;
            }

            // Each CoordinateDto wraps a CoordinateModel. Results are matched back to rows only
            // through Id, so their order does not matter.
            var speedLimits = (await _speedLimitApi.GetSpeedLimitAsync(connectionString, coordinates.Select(x => new CoordinateDto(x))))
                .Select(result => new SpeedLimitModelResult(result))
                .ToList();

            if (speedLimits.Any())
            {
                await SetSpeedLimits(speedLimits);
            }
        }

        private async Task<IEnumerable<ICoordinateModel>> GetCoordinates(int chunkSize)
        {
            var coordinates = new List<ICoordinateModel>();
            try
            {
                using var connection = new SqlConnection(_systemOptions.DatabaseConnectionString);
                await connection.OpenAsync();

                using var command = SelectCoordinatesWithoutSpeedLimit(connection, chunkSize);

                using var dataReader = await command.ExecuteReaderAsync();
                while (await dataReader.ReadAsync())
                {
                    // Column indexes follow the SELECT list: 0 is id, 1 is latitude, 2 is
                    // longitude; the fourth column is not read. Named arguments keep latitude and
                    // longitude in place despite the constructor's longitude-first order.
                    coordinates.Add(new CoordinateModel(
                        id: dataReader.GetInt64(0),
                        latitude: dataReader.GetDecimal(1),
                        longitude: dataReader.GetDecimal(2)));
                }
            }
            catch (Exception e)
            {
                throw new Exception("Something went wrong while trying to get coordinates from the database.", e);
            }

            return coordinates;
        }

        private async Task SetSpeedLimits(IEnumerable<ISpeedLimitModelResult> speedLimits)
        {
            try
            {
                using var connection = new SqlConnection(_systemOptions.DatabaseConnectionString);
                await connection.OpenAsync();

                // Each result is written with its own UPDATE on one connection and no transaction,
                // so a failure part way through leaves the earlier rows updated.
                foreach (var speedLimit in speedLimits)
                {
                    using var command = UpdateSpeedLimitOnCoordinate(connection, speedLimit);
                    await command.ExecuteNonQueryAsync();
                }
            }
            catch (Exception e)
            {
                throw new Exception("Something went wrong while trying to insert the speed limits into the database.", e);
            }
        }

        private static SqlCommand UpdateSpeedLimitOnCoordinate(SqlConnection connection, ISpeedLimitModelResult speedLimits)
        {
            const string sql = 
                "UPDATE gps SET " +
                "int_speedlimit = @SpeedLimit " +
                "WHERE id = @Id";
            var command = new SqlCommand(sql, connection);
            command.Parameters.AddWithValue("@SpeedLimit", speedLimits.SpeedLimit);
            command.Parameters.AddWithValue("@Id", speedLimits.Id);

            return command;
        }

        private static SqlCommand SelectCoordinatesWithoutSpeedLimit(SqlConnection connection, int count)
        {
            const string sql =
                "SELECT TOP (@Count) [id], [dec_latitude], [dec_longitude], [int_speedlimit] " +
                "FROM gps " +
                "WHERE int_speedlimit IS NULL " +
                "  AND dec_latitude IS NOT NULL " +
                "  AND dec_longitude IS NOT NULL " +
                "  AND dec_latitude != 0 " +
                "  AND dec_longitude != 0";
            var command = new SqlCommand(sql, connection);
            command.Parameters.AddWithValue("@Count", count);

            return command;
        }
    }
}
