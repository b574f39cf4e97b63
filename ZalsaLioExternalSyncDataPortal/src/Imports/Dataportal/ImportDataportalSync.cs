/*
 * Runs one Dataportal import. It can first ask the geofencing service to resync, then downloads
 * the configured URL into a "temp" folder under the working directory as name.zip. It unpacks
 * name.json from the download, or falls back to reading the download itself, and parses geo shapes
 * keyed by the identity column. Finally it removes the temporary files and passes the shapes with
 * the configuration to the geofencing service.
 */
using System.IO;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Geofencing;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.DataPortal.Imports.Interfaces;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.Dataportal
{
    public class ImportDataportalSync : BaseExternalSync
    {
        private readonly IImportDataportalSyncConfig _configuration;
        private readonly IFileManager _fileManager;
        private readonly IGeoShapeParser _geoShapeParser;
        private readonly IGeofencingService _geofencingService;
        private readonly ILogger _logger;

        public ImportDataportalSync
        (
            IImportDataportalSyncConfig configuration,
            IFileManager fileManager,
            IGeoShapeParser geoShapeParser,
            IGeofencingService geofencingService,
            ILogger logger
        )
        {
            _configuration = configuration;
            _fileManager = fileManager;
            _geoShapeParser = geoShapeParser;
            _geofencingService = geofencingService;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            // The resync runs before the download, so it has already happened even if the download
            // or parsing fails later.
            if (_configuration.Resync)
            {
                _geofencingService.ReSync();
            }

            var tempPath = Path.Combine(Directory.GetCurrentDirectory(), "temp");

            var zipFileName = _configuration.FileNameWithoutExtension + ".zip";
            var jsonFileName = _configuration.FileNameWithoutExtension + ".json";

            _fileManager.Download(_configuration.Url, Path.Combine(tempPath, zipFileName));

            // A non-zipped download is allowed: it is the JSON itself. Any exception from extraction,
            // including the folder check, is logged at debug level and the run goes on to read the download.
            try
            {
                _fileManager.Extract(Path.Combine(tempPath, zipFileName), jsonFileName, tempPath);
            }
            catch
            {
                _logger.LogDebug($"File is not a valid zip. Perhaps just not zipped.");
                // After the fallback both names point to the downloaded file, so the two Delete
                // calls below hit the same path; File.Delete does not throw for a file that no
                // longer exists.
                jsonFileName = zipFileName;
            }

            var jsonString = _fileManager.Read(Path.Combine(tempPath, jsonFileName));
            // The archive is removed before parsing, while the JSON is removed only after parsing
            // succeeds; if ParseGeoShapes throws, the JSON file stays in the temp folder.
            _fileManager.Delete(Path.Combine(tempPath, zipFileName));
            var shapes = _geoShapeParser.ParseGeoShapes(jsonString, _configuration.IdentityColumn);

            _fileManager.Delete(Path.Combine(tempPath, jsonFileName));

            // check for actual geo shapes
            if (!shapes.Any())
            {
                _logger.LogWarning($"No geo shapes found in ImportDataportalSync.");
                // The temporary files are already gone at this point, and AddGeoShapes is never
                // called with an empty shape list.
                throw new NoGeoShapesFoundException("No geo shapes found in GeoJson!");
            }

            _geofencingService.AddGeoShapes(new GeoShapeModel(shapes, _configuration));

            return Completed(true);
        }
    }
}
