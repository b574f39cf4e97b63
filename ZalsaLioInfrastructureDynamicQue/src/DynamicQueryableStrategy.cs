/*
 * Picks the first registered factory whose AppliesTo accepts the element type and lets it wrap the
 * queryable, so array order decides when several match.
 */
using System.Linq;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.Infrastructure.DynamicQuery
{
    public class DynamicQueryableStrategy : IDynamicQueryableStrategy
    {
        private readonly IDynamicQueryableFactory[] _factories;

        public DynamicQueryableStrategy(IDynamicQueryableFactory[] factories)
        {
            _factories = factories;
        }

        public IDynamicQueryable<T> Create<T>(IQueryable<T> queryable)
        {
            var factory = _factories.FirstOrDefault(x => x.AppliesTo<T>());

            if (factory == null)
            {
                // No matching factory gives null rather than an exception, so callers must check
                // the result.
                return null;
            }

            return factory.Create(queryable);
        }
    }
}
