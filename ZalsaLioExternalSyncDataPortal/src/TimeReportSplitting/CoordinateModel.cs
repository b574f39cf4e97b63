/*
 * Adapts an ICoordinateModelResult to ICoordinateModel by forwarding its GPS id, latitude,
 * longitude and timestamp. No values are stored here, so each read returns whatever the wrapped
 * result holds at that moment.
 */
using System;
using System.Diagnostics;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    /// <summary>
    /// The debugger display shows all four forwarded values at once.
    /// </summary>
    [DebuggerDisplay("GpsId = {GpsId}, Latitude = {Latitude}, Longitude = {Longitude}, Timestamp = {Timestamp}")]
    public class CoordinateModel : ICoordinateModel
    {
        private readonly ICoordinateModelResult _coordinateModelResult;

        public CoordinateModel(ICoordinateModelResult coordinateModelResult)
        {
            _coordinateModelResult = coordinateModelResult;
        }

        public long GpsId => _coordinateModelResult.GpsId;

        public decimal Latitude => _coordinateModelResult.Latitude;

        public decimal Longitude => _coordinateModelResult.Longitude;

        public DateTime Timestamp => _coordinateModelResult.Timestamp;
    }
}
