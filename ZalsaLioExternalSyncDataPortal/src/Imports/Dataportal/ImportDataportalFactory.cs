/*
 * Plugs the Dataportal import into the external sync selection. AppliesTo claims configs whose
 * ResourceType equals ImportDataportal, and Create builds a fresh ImportDataportalSync for each
 * call, with its own file manager and GeoJSON parser, sharing the injected geofencing service and
 * logger.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Geofencing;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.Dataportal
{
    public class ImportDataportalFactory : IExternalSyncFactory
    {
        private readonly IGeofencingService _geofencingService;
        private readonly ILogger _logger;

        /// <summary>
        /// The logger is typed to ImportDataportalSync, so entries the sync writes carry that
        /// category even though it is injected here.
        /// </summary>
        public ImportDataportalFactory
        (
            IGeofencingService geofencingService,
            ILogger<ImportDataportalSync> logger
        )
        {
            _geofencingService = geofencingService;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportDataportal;


        public IExternalSync? Create(ExternalSyncConfig externalSyncConfig)
        {
            // The raw config is wrapped anew on each call, so syncs never share configuration
            // state.
            var config = new ImportDataportalSyncConfig(externalSyncConfig);
            var fileManager = new DataportalFileManager();
            var geoShapeParser = new GeoJsonParser();
            return new ImportDataportalSync(config, fileManager, geoShapeParser, _geofencingService, _logger);
        }
    }
}
