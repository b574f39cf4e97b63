/*
 * Base for the time aggregators: subclasses choose a unit and convert the TimeSpan that
 * AggregateTime returns.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting.QuantityAggregation
{
    public abstract class AggregateTimeBase : IQuantityAggregator
    {
        public abstract bool AppliesTo(string unit);

        public abstract decimal Aggregate(IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>> coordinateSegments);

        protected TimeSpan AggregateTime(IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>> coordinateSegments)
        {
            var result = TimeSpan.Zero;

            foreach (var timeSegment in coordinateSegments)
            {
                // Each segment adds its last timestamp minus its first, which relies on ordered
                // points; First throws on an empty segment. Example: 08:00–08:30 and 09:00–09:15
                // give 45 minutes, and the 30-minute gap between them is left out.
                var timestampFrom = timeSegment.First().Timestamp;
                var timestampTo = timeSegment.Last().Timestamp;

                result += timestampTo.Subtract(timestampFrom);
            }

            return result;
        }
    }
}
