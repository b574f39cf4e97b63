/*
 * Defines dynamic filtering contracts: a factory reports through AppliesTo<T> whether it serves an
 * element type and wraps an IQueryable<T>, and the wrapper's Where applies IDynamicQuery filters.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.Infrastructure.DynamicQuery
{
    public interface IDynamicQueryableFactory
    {
        bool AppliesTo<T>();

        IDynamicQueryable<T> Create<T>(IQueryable<T> queryable);
    }

    public interface IDynamicQueryableStrategy
    {
        IDynamicQueryable<T> Create<T>(IQueryable<T> queryable);
    }

    public interface IDynamicQueryable<out T>
    {
        IQueryable<T> Where(IEnumerable<IDynamicQuery> dynamicQueries);
    }
}
