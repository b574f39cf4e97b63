/*
 * Picks and builds the Google Maps import sync: the caller asks AppliesTo whether a config
 * matches, then Create wraps that config and pairs it with a newly built file manager and KML
 * parser. The geofencing service and logger are injected once and shared by every sync this
 * factory creates.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Geofencing;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.DataPortal.FileManagers;
using ZalsaLio.ExternalSync.DataPortal.Imports.Interfaces;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.GoogleMaps
{
    /// <summary>
    /// Chosen only for configs whose resource type is 297.
    /// </summary>
    public class ImportGoogleMapsFactory : IExternalSyncFactory
    {
        private readonly IFileManager _fileManager;
        private readonly IGeofencingService _geofencingService;
        private readonly ILogger _logger;

        public ImportGoogleMapsFactory
        (
            IFileManager fileManager,
            IGeofencingService geofencingService,
            ILogger<ImportGoogleMapsSync> logger
        )
        {
            _fileManager = fileManager;
            _geofencingService = geofencingService;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportGoogleMaps;

        public IExternalSync? Create(ExternalSyncConfig externalSyncConfig)
        {
            var config = new ImportGoogleMapsSyncConfig(externalSyncConfig);

            // Each call gives the sync its own file manager and KML parser, so no file or parse
            // state carries over between runs.
            return new ImportGoogleMapsSync(config, new GoogleMapsFileManager(), new KmlParser(), _geofencingService, _logger);
        }
    }
}
