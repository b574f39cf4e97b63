/*
 * Contract for an object that supplies a filter predicate over an entity, as an expression tree.
 */
using System;
using System.Linq.Expressions;

namespace ZalsaLio.Infrastructure.Specifications
{
    public interface ISpecificationProvider<TEntity>
    {
        Expression<Func<TEntity, bool>> Criteria();
    }
}
