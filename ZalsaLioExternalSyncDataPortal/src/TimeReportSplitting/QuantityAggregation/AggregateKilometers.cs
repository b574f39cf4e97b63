/*
 * Aggregator for unit "distancekm": it asks the time report splitting service for each segment's
 * distance in the area and adds the results, giving 0 when there are no segments.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting.QuantityAggregation
{
    public class AggregateKilometers : IQuantityAggregator
    {
        private readonly ITimeReportSplittingService _timeReportSplittingService;

        public AggregateKilometers(ITimeReportSplittingService timeReportSplittingService)
        {
            _timeReportSplittingService = timeReportSplittingService;
        }

        public bool AppliesTo(string unit) => unit == "distancekm";

        public decimal Aggregate(IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>> coordinateSegments)
        {
            var result = 0m;

            foreach (var timeSegment in coordinateSegments)
            {
                // Each segment is measured separately, so the distance between the last point of
                // one segment and the first point of the next is not counted.
                result += _timeReportSplittingService.CalculateDistanceInArea(timeSegment.Select(c => new CoordinateModel(c)));
            }

            return result;
        }
    }
}
