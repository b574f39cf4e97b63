/*
 * Contract for building a filter expression over salesman entities from an adapter.
 */
using System;
using System.Linq.Expressions;
using ZalsaLio.Core.Types.__Salesman;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Salesman
{
    public interface ISalesmanSpecificationProvider
    {
        Expression<Func<EntityFramework.Salesman, bool>> Criteria(ISalesmanAdapter salesmanAdapter);
    }
}
