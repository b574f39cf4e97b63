/*
 * Declares salesman data access: lookups by name or id, two import paths, manager and access
 * queries, and storage of portal admin links and language.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Types.__Salesman;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Models;

namespace ZalsaLio.Core.Infrastructure.Salesman;

public interface ISalesmanRepository
{
    IEnumerable<string> GetEmployeeNumbers();
    /// <summary>
    /// Returns int?, so callers must handle a null id.
    /// </summary>
    int? GetIdByName(string name);

    /// <summary>
    /// Marked [Obsolete], so callers compile with a warning. The overload taking ISalesmanImportDto
    /// returns a result, whereas this one returns nothing.
    /// </summary>
    [Obsolete]
    void Import(IEnumerable<ISalesmanAdapter> salesman, SalesmanSpecification salesmanSpecification);

    ISalesmanImportDtoResult Import(ISalesmanImportDto salesmanImportDto);
    ISalesmanImportDtoResult ImportByExternalReference(
        ISalesmanImportDto salesmanImportDto, string externalSystem, string externalReference);

    string GetNameById(int id);
    string[] OauthIdentities();
    IEnumerable<SalesmanModel> GetManagers(int companyId);
    IEnumerable<SalesmanModel> GetUsersWithoutPortalAdminConnection();
    IEnumerable<SalesmanModel> GetUsersWithPortalAdminToDisable();
    /// <summary>
    /// language defaults to null when omitted.
    /// </summary>
    void SavePortalAdminLogin(int salesmanId, string portalAdminUserId, int portalAdminUserDbId, string language = null);
    IEnumerable<SalesmanModel> GetModifiedUsers(DateTime startTime);
    void UpdateLanguageOnUser(int salesmanId, string language);
    List<SalesmanModel> GetSalesmenWithAccessByCompanyId(string accessName, int companyId);
    void ClearSalesmanPortalAdminUserDbId(int salesmanId);
}
