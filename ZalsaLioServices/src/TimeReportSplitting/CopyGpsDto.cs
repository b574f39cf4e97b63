/*
 * Mutable request naming the tracking that receives copies of the listed source GPS coordinate
 * ids.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class CopyGpsDto : ICopyGpsDto
    {
        public int TargetTrackingId { get; set; }
        public IEnumerable<long> SourceCoordinateIds { get; set; }
    }
}
