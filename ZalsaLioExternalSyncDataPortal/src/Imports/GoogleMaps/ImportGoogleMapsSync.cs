/*
 * Imports geo shapes from a KML or KMZ URL. It downloads into the current working directory and,
 * for kmz, unpacks doc.kml and drops the archive. It reads and deletes the remaining file, parses
 * shapes by the identity column and hands them to the geofencing service. An empty result throws
 * NoGeoShapesFoundException.
 */
using System;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Geofencing;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.DataPortal.Imports.Interfaces;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.GoogleMaps
{
    public class ImportGoogleMapsSync : BaseExternalSync
    {
        private readonly IImportGoogleMapsSyncConfig _configuration;
        private readonly IFileManager _fileManager;
        private readonly IGeoShapeParser _geoShapeParser;
        private readonly IGeofencingService _geofencingService;
        private readonly ILogger _logger;

        public ImportGoogleMapsSync
        (
            IImportGoogleMapsSyncConfig configuration,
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
            var fileName = _configuration.FileNameWithoutExtension + "." + _configuration.FileExtension;
            // The comparison is case-sensitive, so an extension of "KMZ" is downloaded and read as
            // plain text.
            if (_configuration.FileExtension == "kmz")
            {
                // Example: name "areas" with extension "kmz" is downloaded as "areas.kmz.zip".
                fileName += ".zip";
            }
            // A relative file name resolves against the current directory, the same folder Extract
            // writes into below.
            _fileManager.Download(_configuration.Url, fileName);
            // A KMZ is a zip of its KML, doc.kml; a .kml is read as it is.
            if (_configuration.FileExtension == "kmz")
            {
                // Unlike the Dataportal import, an extraction failure here is not caught and ends
                // the run.
                _fileManager.Extract(fileName, "doc.kml", Environment.CurrentDirectory);
                _fileManager.Delete(fileName);
                fileName = "doc.kml";
            }
            var kmlString = _fileManager.Read(fileName);
            // The file is removed before parsing, so a parse failure leaves no temporary file
            // behind.
            _fileManager.Delete(fileName);

            var shapes = _geoShapeParser.ParseGeoShapes(kmlString, _configuration.IdentityColumn);

            if (!shapes.Any())
            {
                _logger.LogWarning($"No geo shapes found in ImportGoogleMapsSync.");
                throw new NoGeoShapesFoundException("No geo shapes found in KML/KMZ!");
            }

            _geofencingService.AddGeoShapes(new GeoShapeModel(shapes, _configuration));

            return Completed(true);
        }
    }
}
