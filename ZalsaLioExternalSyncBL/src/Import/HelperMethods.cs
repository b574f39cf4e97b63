/*
 * Maps a VAT code to the company's percentage: "1" to "3" read the Vat1 to Vat3 percentages as
 * decimals. Any other code, null included, gives 0.
 */
using ZalsaLio.Core.Types.Extensions.String.ToDecimal;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import;

public static class HelperMethods
{
    public static decimal MapVat(this CompanyResponse company, string vatCode)
    {
        return vatCode switch
        {
            "1" => company.Vat.Vat1Percentage.ToDecimal(),
            "2" => company.Vat.Vat2Percentage.ToDecimal(),
            "3" => company.Vat.Vat3Percentage.ToDecimal(),
            _ => 0
        };
    }
}
