/*
 * Bundles a list of geo shapes with the dataportal import settings: source URL, identity column
 * and value, and mapping fields. Consumers get both through one IGeoShapeModel.
 */
using ZalsaLio.Core.Types.Geofencing;
using ZalsaLio.Core.Services.Geofencing;
using ZalsaLio.ExternalSync.DataPortal.Imports.Dataportal;
using System.Linq;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.DataPortal
{
    public class GeoShapeModel : IGeoShapeModel
    {
        private readonly IImportDataportalSyncConfig _config;

        public GeoShapeModel(IEnumerable<GeoShape> geoShapes, IImportDataportalSyncConfig config)
        {
            // ToList materializes the incoming sequence once, so a deferred query is not rerun
            // each time GeoShapes is enumerated.
            GeoShapes = geoShapes.ToList();
            _config = config;
        }

        public IEnumerable<GeoShape> GeoShapes { get;}

        /// <summary>
        /// Builds a new list from the config's mapping fields on every read.
        /// </summary>
        public IEnumerable<string> MappingFields => _config.MappingFields.ToList();

        public string SourceUrl => _config.Url;

        public string IdentityColumnName => _config.IdentityColumnName;

        public string IdentityValue => _config.IdentityValue;
    }
}
