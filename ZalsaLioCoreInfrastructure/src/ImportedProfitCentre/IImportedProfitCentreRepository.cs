/*
 * Imports profit centres and deletes a company's profit centres. It also looks up a centre's guid
 * through the small IProfitCentreGuidIdDto declared below.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedProfitCentre
{
    public interface IImportedProfitCentreRepository
    {
        void Import(IImportedProfitCentreDto dto);
        void DeleteAll(int companyId);

        Guid? GetGuidId(IProfitCentreGuidIdDto dto);
    }

    public interface IProfitCentreGuidIdDto
    {
        int CompanyId { get; }
        string ProfitCentreNumber { get; }
    }
}
