/*
 * Exports a company's updated local GPS trips through IOrdrestyringApi and links trips it already
 * holds to cases. Run lists trips changed since the configured start and drops those with a
 * negative category or a blank driver username. It then asks the API which of these it already
 * holds. Returned trips are paired with local ones through the ExternalId text. Unmatched local
 * trips are sent as new MelroroTrip records, and matched ones get only their case reference
 * updated.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.Core.Infrastructure.GpsTrips;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.Ordrestyring.Api;
using OsTimestamp = ZalsaLio.ExternalSync.Ordrestyring.Api.UnixTimestamp;

namespace ZalsaLio.ExternalSync.Ordrestyring.Exports.GpsEntries;

public class ExportGpsTripsSync : BaseExternalSync
{
    private readonly IOrdrestyringApi _ordrestyringApi;
    private readonly IGpsTripsRepository _iGpsTripsRepository;
    private readonly ExportGpsTripsSyncConfig _config;
    private readonly ILogger _logger;

    public ExportGpsTripsSync(IOrdrestyringApi ordrestyringApi, IGpsTripsRepository gpsTripsRepository, ExportGpsTripsSyncConfig config, ILogger logger)
    {
        _iGpsTripsRepository = gpsTripsRepository;
        _config = config;
        _logger = logger;
        _ordrestyringApi = ordrestyringApi;
    }

    public override IExternalSyncResult Run()
    {
        // A trip with a negative category or no driver is left out of both the export and the
        // update.
        var melroroTrips = _iGpsTripsRepository.ListUpdatedTrips(_config.FetchFrom, _config.CompanyId)
            .Where(x => x.Category >= 0 && !string.IsNullOrWhiteSpace(x.DriverUsername))
            .ToList();

        // Stops before any API call when no trip passes the filter.
        if (melroroTrips.None()) return NoChanges();

        // Links service trips to local trips by the text "MELRORO: <id>". New trips get the same
        // ExternalId below, so both formats must stay identical.
        var exportedTrips = _ordrestyringApi.Trips(melroroTrips.Select(x => x.Id))
            .ToList()
            .ToDictionary(osTrip => osTrip, osTrip => melroroTrips.Find(melroroTrip =>
                ($"MELRORO: {melroroTrip.Id.ToString()}") == osTrip.ExternalId));

        // The filtered local trips that no returned trip matched are the ones exported as new.
        var newTrips = melroroTrips.Except(exportedTrips.Values).ToArray();

        // A missing distance, time or coordinate becomes zero or the default DateTime before
        // conversion.
        _ordrestyringApi.ExportGpsTrips(newTrips.Select(x => new MelroroTrip
        {
            Distance = (int)(x.Distance.GetValueOrDefault() * 1000),
            StartAddress = x.AddressStart,
            StopAddress = x.AddressStop,
            Car = ConvertUsername(x.DriverUsername),
            CarRegistrationNumber = x.VehicleLicensePlate,
            ExternalId = $"MELRORO: {x.Id}",
            StartTime = OsTimestamp.Convert(x.StartUtc.GetValueOrDefault()),
            StopTime = OsTimestamp.Convert(x.StopUtc.GetValueOrDefault()),
            Serial = x.VehicleName,
            CaseId = ParseExternalId(x.WorkorderExternalReference),
            StartPoint = new Point
            {
                Latitude = x.LatitudeStart.GetValueOrDefault(),
                Longitude = x.LongitudeStart.GetValueOrDefault()
            },
            StopPoint = new Point
            {
                Latitude = x.LatitudeStop.GetValueOrDefault(),
                Longitude = x.LongitudeStop.GetValueOrDefault()
            }
        }).ToArray());

        // Only OsId and the case reference are resent for trips the service already has; a trip
        // without a numeric work-order reference has no case to link.
        _ordrestyringApi.UpdateGpsTrips(exportedTrips.Where(x => ParseExternalId(x.Value.WorkorderExternalReference) != null).Select(x => new OsTrip
        {
            OsId = x.Key.OsId,
            CaseId = x.Value.WorkorderExternalReference,
        }));

        // Reports changes whenever any trip passed the filter, even if no new trip was exported.
        return CompletedWithChanges(null);
    }

    /// <summary>
    /// Keeps the text before the first '@', so 'name@domain' becomes 'name'. A name without '@'
    /// passes through unchanged.
    /// </summary>
    private static string ConvertUsername(string username)
    {
        if (!username.Contains("@")) return username;
        return username.Substring(0, username.IndexOf("@", StringComparison.Ordinal));
    }

    /// <summary>
    /// TryParse gives null for null, non-numeric or out-of-range text, e.g. '1234' yields 1234,
    /// while '12a' or '99999999999' yield null.
    /// </summary>
    private static int? ParseExternalId(string value) => int.TryParse(value, out int result) ? (int?)result : null;
}
