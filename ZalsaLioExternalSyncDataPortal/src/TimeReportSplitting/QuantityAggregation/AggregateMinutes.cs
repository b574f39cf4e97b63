/*
 * Aggregator for unit "timeminutes": it takes the same summed span as the hours aggregator and
 * returns it as decimal minutes, so 1 h 30 min gives 90.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting.QuantityAggregation
{
    public class AggregateMinutes : AggregateTimeBase
    {
        public override bool AppliesTo(string unit) => unit == "timeminutes";

        public override decimal Aggregate(IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>> coordinateSegments)
        {
            return Convert.ToDecimal(AggregateTime(coordinateSegments).TotalMinutes);
        }
    }
}
