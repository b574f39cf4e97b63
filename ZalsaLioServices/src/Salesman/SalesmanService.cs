/*
 * Salesman service in which every method hands its arguments straight to the injected repository
 * and returns the result unchanged. It covers listing employee numbers, id and name lookups, a
 * bulk import governed by a SalesmanSpecification, and a company-scoped search for salesmen who
 * hold a named access.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Infrastructure.Salesman;
using ZalsaLio.Core.Services.Salesman;
using ZalsaLio.Core.Types.__Salesman;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Models;

namespace ZalsaLio.Services.Salesman
{
    public class SalesmanService : ISalesmanService
    {
        private readonly ISalesmanRepository _salesmanRepository;

        public SalesmanService(ISalesmanRepository salesmanRepository)
        {
            _salesmanRepository = salesmanRepository;
        }

        public IEnumerable<string> GetEmployeeNumbers()
        {
            return _salesmanRepository.GetEmployeeNumbers();
        }

        public int? GetIdByName(string name)
        {
            return _salesmanRepository.GetIdByName(name);
        }

        public void Import(IEnumerable<ISalesmanAdapter> salesman, SalesmanSpecification salesmanSpecification)
        {
            _salesmanRepository.Import(salesman, salesmanSpecification);
        }

        public string GetNameById(int id)
        {
            return _salesmanRepository.GetNameById(id);
        }

        /// <summary>
        /// Returns the repository's list object itself rather than a copy, so a caller that changes
        /// it changes the list the repository handed back.
        /// </summary>
        public List<SalesmanModel> GetSalesmenWithAccessByCompanyId(string accessName, int companyId)
        {
	    return _salesmanRepository.GetSalesmenWithAccessByCompanyId(accessName, companyId);
        }
    }
}
