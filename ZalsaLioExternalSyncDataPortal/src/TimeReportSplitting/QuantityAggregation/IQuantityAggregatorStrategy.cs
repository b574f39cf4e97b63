/*
 * Contract that picks the quantity aggregator for a given unit string.
 */
namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting.QuantityAggregation
{
    public interface IQuantityAggregatorStrategy
    {
        IQuantityAggregator GetAggregator(string unit);
    }
}
