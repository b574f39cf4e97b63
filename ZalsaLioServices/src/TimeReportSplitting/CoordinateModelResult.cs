/*
 * Immutable GPS point copied from a coordinate DTO in the constructor: id, position, timestamp, an
 * optional resource id and a tracking id.
 */
using System;
using System.Diagnostics;
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    /// <summary>
    /// The debugger display leaves out TrackingId.
    /// </summary>
    [DebuggerDisplay("GpsId = {GpsId}, ResourceId = {ResourceId}, Timestamp = {Timestamp}, Latitude = {Latitude}, Longitude = {Longitude}")]
    public class CoordinateModelResult : ICoordinateModelResult
    {
        public long GpsId { get; }
        /// <summary>
        /// Latitude and longitude are decimals, and the distance calculation in
        /// TimeReportSplittingService casts them to double.
        /// </summary>
        public decimal Latitude { get; }
        public decimal Longitude { get; }
        public DateTime Timestamp { get; }
        public int? ResourceId { get; }
        public int TrackingId { get; }

        public CoordinateModelResult(ICoordinateDtoResult coordinateDto)
        {
            GpsId = coordinateDto.GpsId;
            Latitude = coordinateDto.Latitude;
            Longitude = coordinateDto.Longitude;
            Timestamp = coordinateDto.Timestamp;
            ResourceId = coordinateDto.ResourceId;
            TrackingId = coordinateDto.TrackingId;
        }
    }
}
