/*
 * Reads companies that have no subdivision and writes subdivision ids back onto companies, each
 * method in its own context.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Infrastructure.Company;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Company
{
    public class CompanyRepository : ICompanyRepository
    {
        private readonly ISystemOptions _systemOptions;

        public CompanyRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public IEnumerable<ICompanyDtoResult> GetCompaniesWithoutSubdivision()
        {
            using (Entities context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Only Id and Name are filled, so SubdivisionId and VatNumber stay unset in the
                // results.
                IQueryable<ICompanyDtoResult> companyQuery = context.company
                    .Where(x => x.int_portaladmin_subdivision == null)
                    .Select(x => new CompanyDtoResult
                    {
                        Id = x.id,
                        Name = x.str_name
                    });

                // ToList runs the query while the context is still open, before the using block
                // disposes it.
                return companyQuery.ToList();
            };
        }

        public void UpdateSubdivisionOnCompanies(IEnumerable<IUpdateSubdivisionOnCompanyDto> updatedCompanies)
        {
            using (Entities context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                foreach (var updatedCompany in updatedCompanies)
                {
	                // A missing company throws before SaveChanges, so none of the updates made in
	                // the loop are saved.
	                var company = context.company.FirstOrDefault(x => x.id == updatedCompany.Id);
	                if (company == null)
		                throw new System.Exception("Couldn't find MELRORO company when trying to save subdivision id.");
	                company.int_portaladmin_subdivision = updatedCompany.SubdivisionId;
                }

                // One save writes every changed company together.
                context.SaveChanges();
            };
        }
    }
}
