/*
 * Wraps a company DTO result for the service layer and exposes the company id and a digits-only
 * form of its corporate identification number.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using ZalsaLio.Core.Services.ImportedVehicle;
using System.Text.RegularExpressions;

namespace ZalsaLio.Services.ImportedVehicle;

public class CompanyModelResult : ICompanyModelResult
{
    private readonly ICompanyDtoResult _company;

    public CompanyModelResult(ICompanyDtoResult company)
    {
        _company = company;
    }

    #region Implementation of ICompanyModelResult

    public int CompanyId => _company.CompanyId;
    /// <summary>
    /// Every non-digit character is removed, so "556677-8899" becomes "5566778899". A null number
    /// gives an empty string and never reaches Regex.Replace.
    /// </summary>
    public string CorporateIdentificationNumber => _company.CorporateIdentificationNumber == null ? string.Empty : Regex.Replace(_company.CorporateIdentificationNumber, "[^0-9]", "");
    #endregion
}
