/*
 * Selects salesmen whose employee number exactly equals the given value, returning the test as an
 * expression tree.
 */
using System;
using System.Linq.Expressions;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Specifications.Salesman
{
    public class SalesmanEmployeeNumberSpecification : ISpecificationProvider<EntityFramework.Salesman>
    {
        private readonly string _employeeNumber;

        public SalesmanEmployeeNumberSpecification(string employeeNumber)
        {
            this._employeeNumber = employeeNumber;
        }

        public Expression<Func<EntityFramework.Salesman, bool>> Criteria()
        {
            // Only the employee number is compared, with no company condition, so matches can come
            // from any company.
            return salesman => salesman.str_employeenumber == this._employeeNumber;
        }
    }
}
