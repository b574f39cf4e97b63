/*
 * Builds an export-vehicles sync provider for the Next API for each config this factory accepts.
 * AppliesTo filters configs by their resource type, and Create wraps the raw config, fetches a
 * token through the token repository, builds an authenticated NextApi and passes it to the
 * provider. The logger and repositories are injected once and shared by every provider this
 * factory creates.
 */
using Microsoft.Extensions.Logging;
using Melroro.Tools.RestApi;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Infrastructure.GpsTrips;
using ZalsaLio.Core.Infrastructure.Vehicle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Next.ApiClient;
using ZalsaLio.ExternalSync.Next.Imports;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Next.Export
{
    public class NextExportVehiclesSyncFactory : IExternalSyncFactory
    {
        /// <summary>
        /// The dependencies are stored as given, with no null checks made here.
        /// </summary>
        public NextExportVehiclesSyncFactory(ILogger<NextExportVehiclesSyncProvider> logger,
            IVehicleRepository vehicleRepository,
            ITokenRepository tokenRepository,
            IGpsTripsRepository tripsRepository)
        {
            _logger = logger;
            _vehicleRepository = vehicleRepository;
            _tokenRepository = tokenRepository;
            _tripsRepository = tripsRepository;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // This factory handles only configs whose ResourceType is 433.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportNextVehicles;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // The wrapped config supplies the password used for the token request below.
            var config = new NextSyncConfig(syncConfig);
            // Blocks until the token is fetched, and failures surface wrapped in an
            // AggregateException. The token is fetched once per Create call and used by that
            // provider's NextApi.
            var token = new NextTokenProvider(config, _tokenRepository).GetToken(config.Password).Result;
            var nextApi = new NextApi(config, token);

            // Each provider gets its own NextApi and token, but the logger and repositories are
            // shared instances.
            return new NextExportVehiclesSyncProvider(config, nextApi, _logger, _vehicleRepository, _tripsRepository);
        }

        private readonly ILogger<NextExportVehiclesSyncProvider> _logger;
        private readonly IVehicleRepository _vehicleRepository;
        private readonly ITokenRepository _tokenRepository;
        private readonly IGpsTripsRepository _tripsRepository;
    }
}
