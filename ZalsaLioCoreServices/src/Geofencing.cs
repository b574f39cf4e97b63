/*
 * Declares geofencing. A shape model bundles GeoShape values with a source URL, an identity column
 * and value, and mapping field names. The service adds or deletes through such a model and has a
 * parameterless ReSync.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.Geofencing;

namespace ZalsaLio.Core.Services.Geofencing;

public interface IGeoShapeModel
{
    IEnumerable<GeoShape> GeoShapes { get; }
    string SourceUrl { get; }
    string IdentityColumnName { get; }
    string IdentityValue { get; }
    IEnumerable<string> MappingFields { get; }
}

public interface IGeofencingService
{
    void AddGeoShapes(IGeoShapeModel geoShapeModel);
    void DeleteGeoShape(IGeoShapeModel model);
    void ReSync();
}
