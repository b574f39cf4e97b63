/*
 * Turns GeoJSON feature-collection text into GeoShape records, each pairing the named attribute's
 * value with that feature's geometry as WKT. ParseGeoShapes reads the text and hands each feature
 * to ExtractGeoShape, which gathers component geometries of the listed types and keeps the first.
 */
using System.Collections.Generic;
using System.Linq;
using NetTopologySuite.IO;
using ZalsaLio.ExternalSync.DataPortal.Imports.Interfaces;
using ZalsaLio.Core.Types.Geofencing;
using NetTopologySuite.Features;
using NetTopologySuite;
using NetTopologySuite.Geometries.Utilities;
using NetTopologySuite.Geometries;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.Dataportal
{
    public class GeoJsonParser : IGeoShapeParser
    {
        public ICollection<GeoShape> ParseGeoShapes(string data, string identityColumn)
        {
            var reader = new GeoJsonReader();
            var geoShapes = reader.Read<FeatureCollection>(data);

            // If the reader yields no collection, callers get null rather than an empty list.
            if (geoShapes == null)
            {
                return null;
            }
            var result = new List<GeoShape>();

            foreach (var geoShape in geoShapes)
            {
                // The identifier is the attribute value's ToString(), so numeric identity values
                // become their text form.
                result.Add(new GeoShape
                {
                    GeoShapeIdentifier = geoShape.Attributes[identityColumn].ToString(),
                    GeoShapeAsWkt = ExtractGeoShape(geoShape).ToText()
                });
            }

            return result;
        }

        private static Geometry ExtractGeoShape(IFeature feature)
        {
            // extract the geometry if it was inside a multipart geometry somewhere.
            var geomList = new List<Geometry>();
            // Call order sets priority: matches from earlier calls sit first in geomList, so a
            // collection holding a point and a polygon yields the point.
            new GeometryExtracter<Point>(geomList).Filter(feature.Geometry);
            new GeometryExtracter<MultiPoint>(geomList).Filter(feature.Geometry);
            new GeometryExtracter<LineString>(geomList).Filter(feature.Geometry);
            new GeometryExtracter<MultiLineString>(geomList).Filter(feature.Geometry);
            new GeometryExtracter<LinearRing>(geomList).Filter(feature.Geometry);
            new GeometryExtracter<Polygon>(geomList).Filter(feature.Geometry);
            new GeometryExtracter<MultiPolygon>(geomList).Filter(feature.Geometry);
            // First() throws when the feature holds none of the listed geometry types.
            return geomList.First();
        }
    }
}
