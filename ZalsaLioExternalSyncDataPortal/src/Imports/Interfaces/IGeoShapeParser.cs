/*
 * Contract that turns raw shape text into GeoShape records keyed by the named column.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.Geofencing;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.Interfaces
{
    public interface IGeoShapeParser
    {
        ICollection<GeoShape> ParseGeoShapes(string data, string identityColumn);
    }
}
