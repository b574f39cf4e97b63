/*
 * Declares salesman lookups by name (returning an id that may be null) and by id, a list of
 * employee numbers, a batch import of adapters under a SalesmanSpecification, and a query for
 * salesmen holding a named access in a company.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.__Salesman;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Models;

namespace ZalsaLio.Core.Services.Salesman;

public interface ISalesmanService
{
    IEnumerable<string> GetEmployeeNumbers();
    int? GetIdByName(string name);
    void Import(IEnumerable<ISalesmanAdapter> salesman, SalesmanSpecification salesmanSpecification);
    string GetNameById(int id);
    List<SalesmanModel> GetSalesmenWithAccessByCompanyId(string accessName, int companyId);
}
