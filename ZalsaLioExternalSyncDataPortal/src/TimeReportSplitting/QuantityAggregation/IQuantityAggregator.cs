/*
 * Contract for turning coordinate segments into one decimal quantity, with AppliesTo saying which
 * unit strings an implementation handles.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting.QuantityAggregation
{
    public interface IQuantityAggregator
    {
        bool AppliesTo(string unit);
        decimal Aggregate(IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>> coordinateSegments);
    }
}
