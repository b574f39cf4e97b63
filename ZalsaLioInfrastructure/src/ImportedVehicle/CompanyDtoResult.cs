/*
 * Plain result holder pairing a company's numeric id with its corporate identification number.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;

namespace ZalsaLio.Infrastructure.ImportedVehicle
{
    public class CompanyDtoResult : ICompanyDtoResult
    {
        public int CompanyId { get; set; }
        public string? CorporateIdentificationNumber { get; set; }
    }
}
