/*
 * Lists companies that have no subdivision and writes subdivision ids back in bulk as company id
 * and subdivision id pairs. VatNumber is the only result property with a setter.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.Company
{
    public interface ICompanyRepository
    {
        IEnumerable<ICompanyDtoResult> GetCompaniesWithoutSubdivision();
        void UpdateSubdivisionOnCompanies(IEnumerable<IUpdateSubdivisionOnCompanyDto> updatedCompanies);
    }

    public interface IUpdateSubdivisionOnCompanyDto
    {
        int Id { get; }
        int SubdivisionId { get; }
    }

    public interface ICompanyDtoResult
    {
        int Id { get; }

        string Name { get; }

        string VatNumber { get; set; }
    }
}
