/*
 * Settable holder for a company's id, name, optional subdivision id and VAT number.
 */
using ZalsaLio.Core.Infrastructure.Company;

namespace ZalsaLio.Infrastructure.Company
{
    public class CompanyDtoResult : ICompanyDtoResult
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public int? SubdivisionId { get; set; }
        public string VatNumber { get; set; }
    }
}
