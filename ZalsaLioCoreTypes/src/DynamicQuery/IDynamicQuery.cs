/*
 * A single query condition: the property it targets, its value converted to a requested type, and
 * a predicate built from a property selector.
 */
using System;
using System.Linq.Expressions;

namespace ZalsaLio.Core.Types.DynamicQuery
{
    public interface IDynamicQuery
    {
        string PropertyName { get; }
        T GetValue<T>();
        Expression<Func<TEntity,bool>> CreateExpression<TEntity, TProperty>(Expression<Func<TEntity, TProperty>> property);

    }
}
