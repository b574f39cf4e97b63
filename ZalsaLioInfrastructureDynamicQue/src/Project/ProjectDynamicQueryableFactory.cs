/*
 * Matches only the exact project entity type, compared with ==, and wraps a queryable of that type
 * in ProjectDynamicQueryable.
 */
using System.Linq;

namespace ZalsaLio.Infrastructure.DynamicQuery.Project
{
    public class ProjectDynamicQueryableFactory : IDynamicQueryableFactory
    {
        public bool AppliesTo<T>()
        {
            return typeof(T) == typeof(EntityFramework.project);
        }

        public IDynamicQueryable<T> Create<T>(IQueryable<T> queryable)
        {
            // Meant to follow AppliesTo; for any other T the as casts give null.
            return new ProjectDynamicQueryable(queryable as IQueryable<EntityFramework.project>) as IDynamicQueryable<T>;
        }
    }
}
