/*
 * Holds one GPS position with its timestamp and the tracker and resource it belongs to, where
 * ResourceId may be null. The attribute only changes how instances appear in a debugger.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using System.Diagnostics;
using System;

namespace ZalsaLio.Infrastructure.TimeReportSplitting
{
    [DebuggerDisplay("GpsId = {GpsId}, ResourceId = {ResourceId}, Timestamp = {Timestamp}, Latitude = {Latitude}, Longitude = {Longitude}")]
    public class CoordinateDtoResult : ICoordinateDtoResult
    {
        public long GpsId { get; set; }
        public int TrackingId { get; set; }
        public decimal Latitude { get; set; }
        public decimal Longitude { get; set; }
        public DateTime Timestamp { get; set; }
        public int? ResourceId { get; set; }
        public int ResourceType { get; set; }
    }
}
