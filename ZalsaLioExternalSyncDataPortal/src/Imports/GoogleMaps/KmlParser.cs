/*
 * Turns KML text into GeoShape records, one per Placemark found anywhere in the document, using
 * LINQ to XML and NetTopologySuite geometries written out as WKT. Every element match compares
 * only the local name, so KML with or without its namespace is read the same. Local functions
 * share one GeometryFactory: Coordinates parses tuple text, Shape turns a geometry element into a
 * Geometry, and the final query picks an identifier and one geometry per Placemark.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using NetTopologySuite.Geometries;
using ZalsaLio.Core.Types.Geofencing;
using ZalsaLio.ExternalSync.DataPortal.Imports.Interfaces;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.GoogleMaps
{
    public class KmlParser : IGeoShapeParser
    {
        /// <summary>
        /// data is KML text. Each Placemark is a shape: its identifier is the value of identityColumn, either "name"
        /// (the Placemark's name) or the name of one of its ExtendedData fields (Data or SimpleData); its geometry is
        /// the first Point, else LineString, else Polygon in it (coordinates are longitude,latitude[,altitude]).
        /// </summary>
        public ICollection<GeoShape> ParseGeoShapes(string data, string identityColumn)
        {
            // The factory is created with defaults, so no SRID is set on the geometries.
            var factory = new GeometryFactory();
            // Matches direct children by local name, ignoring the namespace.
            IEnumerable<XElement> Children(XElement e, string name) => e.Elements().Where(x => x.Name.LocalName == name);
            // Takes the first coordinates descendant and splits it on whitespace (a null separator
            // array), then splits each tuple on commas. Longitude and latitude are parsed with the
            // invariant culture and any altitude is dropped, so "18,59,0 18.1,59,0" gives (18 59),
            // (18.1 59). It throws if no coordinates element exists or a tuple has fewer than two
            // parts.
            Coordinate[] Coordinates(XElement e) => e.Descendants().First(x => x.Name.LocalName == "coordinates").Value
                .Split((char[])null, StringSplitOptions.RemoveEmptyEntries).Select(c => c.Split(','))
                .Select(c => new Coordinate(double.Parse(c[0], CultureInfo.InvariantCulture), double.Parse(c[1], CultureInfo.InvariantCulture))).ToArray();
            // Returns null for any element that is not a Point, LineString or Polygon, so the
            // caller can run it over every descendant.
            Geometry Shape(XElement e)
            {
                switch (e.Name.LocalName)
                {
                    // A Point uses only the first tuple.
                    case "Point": return factory.CreatePoint(Coordinates(e)[0]);
                    case "LineString": return factory.CreateLineString(Coordinates(e));
                    case "Polygon":
                        // The outer ring comes from the first outerBoundaryIs, and each
                        // innerBoundaryIs becomes a hole; Coordinates searches descendants, so the
                        // LinearRing wrapper needs no handling.
                        return factory.CreatePolygon(factory.CreateLinearRing(Coordinates(Children(e, "outerBoundaryIs").First())),
                            Children(e, "innerBoundaryIs").Select(x => factory.CreateLinearRing(Coordinates(x))).ToArray());
                    default: return null;
                }
            }

            // The identifier is the trimmed name child, or the first Data/SimpleData whose name
            // attribute matches; Data's value child is used, else the element's own text. First
            // throws when nothing matches. The stable OrderBy ranks Point, then LineString, then
            // Polygon, so a Placemark holding a Point and a Polygon yields the Point. A Placemark
            // with no geometry throws.
            return XDocument.Parse(data).Descendants().Where(e => e.Name.LocalName == "Placemark").Select(p => new GeoShape
            {
                GeoShapeIdentifier = identityColumn == "name"
                    ? Children(p, "name").First().Value.Trim()
                    : p.Descendants().Where(d => (d.Name.LocalName == "Data" || d.Name.LocalName == "SimpleData") && (string)d.Attribute("name") == identityColumn)
                        .Select(d => (Children(d, "value").FirstOrDefault() ?? d).Value.Trim()).First(),
                GeoShapeAsWkt = p.Descendants().Select(Shape).Where(g => g != null).OrderBy(g => g is Point ? 0 : g is LineString ? 1 : 2).First().ToText()
            }).ToList();
        }
    }
}
