/*
 * Declares geo shape storage. Shapes are added as WKT text with a source URL. They are then
 * located, updated or deleted by identifier plus resource id. TruncateGeoShapes takes no key.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.Geofencing
{
    public interface IGeofencingRepository
    {
        void AddGeoShape(IGeoShapeDto geoShape);
        void UpdateGeoShape(int id, String geoShape, string sourceUrl);
        Int32? GetExistingGeoShapeId(string identifier, int resourceId); 
        void DeleteGeoShape(string identifier, int resourceId);
        void TruncateGeoShapes();
    }

    public interface IGeoShapeDto
    {
        string GeoShapeId { get; }
        string GeoShapeAsWkt { get; }
        int? ResourceType { get; }
        int? ResourceId { get; }
        string SourceUrl { get; }
    }
}
