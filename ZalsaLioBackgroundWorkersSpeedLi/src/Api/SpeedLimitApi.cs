/*
 * Looks up a speed limit for each coordinate by calling a stored procedure over one SQL
 * connection, opened from the meta setting's value. GetSpeedLimitAsync opens that connection and
 * passes it to RunStoredProcedure once per coordinate, awaiting each call before the next.
 * Coordinates whose procedure result does not parse as an int are left out of the returned
 * collection, so it can hold fewer items than were passed in. Exceptions from opening the
 * connection or running the procedure are rethrown unchanged to the caller.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.SystemConfiguration;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Api
{
    public class SpeedLimitApi : ISpeedLimitApi
    {
        private readonly ILogger _logger;
        public SpeedLimitApi(ILogger<SpeedLimitApi> logger)
        {
            _logger = logger;
        }

        public async Task<IEnumerable<ISpeedLimitDtoResult>> GetSpeedLimitAsync(IMetaSettingModelResult metaSetting, IEnumerable<ICoordinateDto> coordinates)
        {
            var speedLimits = new ConcurrentBag<ISpeedLimitDtoResult>();
            try
            {
                using var connection = new SqlConnection(metaSetting.Value);
                await connection.OpenAsync();

                // One procedure call at a time: the connection runs one command at a time. ConcurrentBag
                // collects the results in no fixed order, so callers match them by Id.
                foreach (var coordinate in coordinates)
                {
                    var speedLimit = await RunStoredProcedure(connection, coordinate);
                    if (speedLimit != null)
                    {
                        speedLimits.Add(speedLimit);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return speedLimits;
        }

        /// <summary>
        /// The result comes from the procedure's return value, not from a result set or an output
        /// parameter. If the text of that value does not parse as an int, the method returns null
        /// and the caller skips this coordinate.
        /// </summary>
        private async Task<SpeedLimitDtoResult> RunStoredProcedure(SqlConnection connection, ICoordinateDto coordinate)
        {
            try
            {
                using var storedProcedure = new SqlCommand("dbo.[get_speed_limit_at_coordinate]", connection)
                {
                    CommandType = CommandType.StoredProcedure
                };
                storedProcedure.Parameters.Add("@Latitude", SqlDbType.Decimal).Value = coordinate.Latitude;
                storedProcedure.Parameters.Add("@Longitude", SqlDbType.Decimal).Value = coordinate.Longitude;
                // ReturnValue direction captures the integer the procedure returns; the parameter
                // name is only the key used to read it back after execution.
                storedProcedure.Parameters.Add("@speed_limit", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;

                await storedProcedure.ExecuteNonQueryAsync();

                // The value is turned into text and parsed, so a return of 50 gives a result with
                // speed limit 50 for this coordinate's Id.
                if (int.TryParse(storedProcedure.Parameters["@speed_limit"].Value.ToString(), out var speed))
                {
                    return new SpeedLimitDtoResult
                    (
                       id: coordinate.Id,
                       speedlimit: speed
                    );
                }
            }
            catch (Exception)
            {
                throw;
            }

            return null;
        }
    }
}
