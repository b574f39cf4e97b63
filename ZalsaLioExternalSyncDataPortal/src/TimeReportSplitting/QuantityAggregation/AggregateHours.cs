/*
 * Aggregator for unit "timehours": it takes the summed span of all segments from AggregateTimeBase
 * and returns it as decimal hours, so 90 minutes in total gives 1.5.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting.QuantityAggregation
{
    public class AggregateHours : AggregateTimeBase
    {
        public override bool AppliesTo(string unit) => unit == "timehours";

        public override decimal Aggregate(IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>> coordinateSegments)
        {
            return Convert.ToDecimal(AggregateTime(coordinateSegments).TotalHours);
        }
    }
}
