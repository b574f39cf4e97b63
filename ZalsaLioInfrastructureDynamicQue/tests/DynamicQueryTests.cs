/*
 * Tests the dynamic query classes on an in-memory list of two offices. A strategy built from both
 * factories is expected to produce an office query that filters by "office_name", returns every
 * row for an empty filter list, and throws for a key it does not know.
 */
using System;
using System.Linq;
using Xunit;
using ZalsaLio.EntityFramework;
using ZalsaLio.Infrastructure.DynamicQuery.Office;
using ZalsaLio.Infrastructure.DynamicQuery.Salesman;
using Q = ZalsaLio.Core.Types.DynamicQuery.DynamicQuery;

namespace ZalsaLio.Infrastructure.DynamicQuery.Tests
{
    public class DynamicQueryTests
    {
        private static readonly IQueryable<office> Offices = new[] { new office { id = 1, str_name = "A" }, new office { id = 2, str_name = "B" } }.AsQueryable();

        [Fact]
        public void StrategyFiltersOfficesByName()
        {
            // Both factories are supplied, and the strategy is expected to pick the office one for
            // an IQueryable of offices.
            var q = new DynamicQueryableStrategy(new IDynamicQueryableFactory[] { new SalesmanDynamicQueryableFactory(), new OfficeDynamicQueryableFactory() }).Create(Offices);
            Assert.Equal(2, q.Where(new[] { new Q("office_name", "B") }).Single().id);
            Assert.Equal(2, q.Where(new Q[0]).Count());
        }

        [Fact]
        public void UnknownKeyThrows()
        {
            // "office_city" is not a key the office query handles, so NotImplementedException is
            // expected.
            Assert.Throws<NotImplementedException>(() => new OfficeDynamicQueryable(Offices).Where(new[] { new Q("office_city", "B") }));
        }
    }
}
