/*
 * Selects salesmen whose name exactly equals the given value, returning the test as an expression
 * tree.
 */
using System;
using System.Linq.Expressions;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Specifications.Salesman
{
    public class SalesmanNameSpecification : ISpecificationProvider<EntityFramework.Salesman>
    {
        private readonly string _name;

        public SalesmanNameSpecification(string name)
        {
            this._name = name;
        }

        public Expression<Func<EntityFramework.Salesman, bool>> Criteria()
        {
            // Exact == comparison on str_name only, with no company filter.
            return salesman => salesman.str_name == this._name;
        }
    }
}
