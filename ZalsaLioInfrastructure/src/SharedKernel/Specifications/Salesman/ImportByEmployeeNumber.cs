/*
 * Builds a filter that matches a salesman row on both employee number and company from the
 * adapter, so equal employee numbers in different companies stay apart.
 */
using ZalsaLio.Core.Types.__Salesman;
using ZalsaLio.Infrastructure.Salesman;
using System;
using System.Linq.Expressions;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.SharedKernel.Specifications.Salesman
{
    public class ImportByEmployeeNumber : ISalesmanSpecificationProvider
    {
        public Expression<Func<EntityFramework.Salesman, bool>> Criteria(ISalesmanAdapter salesmanAdapter)
        {
            return salesman =>
                salesman.str_employeenumber == salesmanAdapter.EmployeeNumber.Value
                && salesman.int_company == salesmanAdapter.Company.Value;
        }
    }
}
