/*
 * Matches only the exact Salesman entity type and wraps its queryable in SalesmanDynamicQueryable,
 * which maps salesman_ property names to entity members.
 */
using System.Linq;

namespace ZalsaLio.Infrastructure.DynamicQuery.Salesman
{
    public class SalesmanDynamicQueryableFactory : IDynamicQueryableFactory
    {
        public bool AppliesTo<T>()
        {
            return typeof(T) == typeof(EntityFramework.Salesman);
        }

        public IDynamicQueryable<T> Create<T>(IQueryable<T> queryable)
        {
            // Meant to follow AppliesTo; for any other T the as casts give null.
            return new SalesmanDynamicQueryable(queryable as IQueryable<EntityFramework.Salesman>) as IDynamicQueryable<T>;
        }
    }
}
