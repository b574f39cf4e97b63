/*
 * Turns a list of dynamic query filters into predicates through the subclass's GetDynamicQuery and
 * chains them with Where on a fresh copy made by CreateImmutable, so every filter must match.
 */
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.Infrastructure.DynamicQuery
{
    public abstract class BaseDynamicQueryable<T> : IDynamicQueryable<T>
    {
        private IQueryable<T> _queryable;

        protected abstract BaseDynamicQueryable<T> CreateImmutable(IQueryable<T> queryable);

        protected BaseDynamicQueryable(IQueryable<T> queryable)
        {
            _queryable = queryable;
        }

        public IQueryable<T> Where(IEnumerable<IDynamicQuery> dynamicQueries)
        {
            // Filtering a copy keeps this instance's queryable unchanged, so each Where call
            // starts again from the constructor's queryable.
            var immutable = CreateImmutable(_queryable);
            immutable.ExecuteWhere(dynamicQueries.ToList());
            return immutable._queryable;
        }

        private void ExecuteWhere(IEnumerable<IDynamicQuery> dynamicQueries)
        {
            // Every predicate is built before any is applied; with no queries the queryable comes
            // back unfiltered.
            var expressions = dynamicQueries.Select(GetDynamicQuery).ToList();

            if (!expressions.Any())
            {
                return;
            }

            foreach (var expression in expressions)
            {
                _queryable = _queryable.Where(expression);
            }
        }

        protected abstract Expression<System.Func<T, bool>> GetDynamicQuery(IDynamicQuery query);
    }
}
