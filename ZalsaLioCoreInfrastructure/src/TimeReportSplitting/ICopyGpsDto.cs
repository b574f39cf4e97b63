/*
 * Lists long source coordinate ids to copy onto one target tracking id.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ICopyGpsDto
{
    IEnumerable<long> SourceCoordinateIds { get; }
    int TargetTrackingId { get; }
}
