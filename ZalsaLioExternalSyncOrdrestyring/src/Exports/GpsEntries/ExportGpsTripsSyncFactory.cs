/*
 * The strategy selects this factory for ExportOrdrestyrningGpsTrips configs. Each Create wraps the
 * config, builds a new GraphQL client from its URL and token, and passes the client, the trip
 * repository, the config and the logger to ExportGpsTripsSync. The logger typed for the sync is
 * handed to the client as well.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.GpsTrips;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Ordrestyring.Api;

namespace ZalsaLio.ExternalSync.Ordrestyring.Exports.GpsEntries;

/// <summary>
/// Selected for configs of type 323. Each Create builds the config and a GraphQL client for its URL and token.
/// </summary>
public class ExportGpsTripsSyncFactory : IExternalSyncFactory
{
    private readonly IGpsTripsRepository _gpsTripsRepository;
    private readonly ILogger<ExportGpsTripsSync> _logger;

    public ExportGpsTripsSyncFactory(IGpsTripsRepository gpsTripsRepository, ILogger<ExportGpsTripsSync> logger)
    {
        _gpsTripsRepository = gpsTripsRepository;
        _logger = logger;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportOrdrestyrningGpsTrips;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ExportGpsTripsSyncConfig(syncConfig);
        // Only the repository and logger are shared between runs.
        return new ExportGpsTripsSync(new OrdrestyringApi(config.Url, config.Token, _logger), _gpsTripsRepository, config, _logger);
    }
}
