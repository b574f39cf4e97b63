/*
 * Aggregator for unit "marker": it returns 1 for any input, even an empty one, so a marker counts
 * once whatever the tracked time or distance.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting.QuantityAggregation
{
    public class AggregateMarker : IQuantityAggregator
    {
        public bool AppliesTo(string unit) => unit == "marker";

        public decimal Aggregate(IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>> coordinateSegments) => 1;
    }
}
