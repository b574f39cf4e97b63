/*
 * Turns absolute timestamps into whole-second offsets from the first coordinate. For example,
 * points at 10:00:00 and 10:01:30.7 give 0 and 90, since the cast truncates. The result is a
 * deferred `Select`, so the source is enumerated again when the query is serialized. An empty
 * source throws on `First`.
 */
using System.Collections.Generic;
using System.Linq;
using Evdatix.Models;
 
namespace Evdatix.Extensions
{
    internal static class CoordinateListExtensions
    {
        internal static IEnumerable<CoordinateWithOffset> ToOffsetCoordinate(this IEnumerable<Coordinate> coordinatesWithTime)
        {
            var origin = coordinatesWithTime.First().Time;
 
            return coordinatesWithTime.Select(x => new CoordinateWithOffset(x.Latitude, x.Longitude, (int)(x.Time - origin).TotalSeconds));
        }
    }
}
