/*
 * One coordinate for time report splitting. GpsId is long, matching
 * ICopyGpsDto.SourceCoordinateIds, and the nullable ResourceId goes with a non-nullable int
 * ResourceType.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ICoordinateDtoResult
{
    long GpsId { get; }
    int TrackingId { get; }
    decimal Latitude { get; }
    decimal Longitude { get; }
    DateTime Timestamp { get; }
    int? ResourceId { get; }
    int ResourceType { get; }
}
