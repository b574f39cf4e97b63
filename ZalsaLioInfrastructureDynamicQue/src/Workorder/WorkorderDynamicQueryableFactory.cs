/*
 * Matches only the exact Workorder entity type and wraps its queryable in
 * WorkorderDynamicQueryable.
 */
using System.Linq;

namespace ZalsaLio.Infrastructure.DynamicQuery.Workorder
{
    public class WorkorderDynamicQueryableFactory : IDynamicQueryableFactory
    {
        public bool AppliesTo<T>()
        {
            return typeof(T) == typeof(EntityFramework.Workorder);
        }

        public IDynamicQueryable<T> Create<T>(IQueryable<T> queryable)
        {
            // Meant to follow AppliesTo; for any other T the as casts give null.
            return new WorkorderDynamicQueryable(queryable as IQueryable<EntityFramework.Workorder>) as IDynamicQueryable<T>;
        }
    }
}
