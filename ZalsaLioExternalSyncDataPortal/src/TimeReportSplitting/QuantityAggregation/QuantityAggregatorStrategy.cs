/*
 * Picks the aggregator for a unit from all injected IQuantityAggregator instances.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting.QuantityAggregation
{
    public class QuantityAggregatorStrategy : IQuantityAggregatorStrategy
    {
        private readonly IEnumerable<IQuantityAggregator> _aggregators;

        public QuantityAggregatorStrategy(IEnumerable<IQuantityAggregator> aggregators)
        {
            _aggregators = aggregators;
        }

        /// <summary>
        /// SingleOrDefault throws InvalidOperationException if two aggregators claim the same unit.
        /// If none claims it, an Exception naming the unit is thrown instead.
        /// </summary>
        public IQuantityAggregator GetAggregator(string unit)
            => _aggregators.SingleOrDefault(c => c.AppliesTo(unit)) ?? throw new Exception($"No calculator for '{unit}' registered.");
    }
}
