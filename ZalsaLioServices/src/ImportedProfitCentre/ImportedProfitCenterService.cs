/*
 * Serves imported profit centres through IImportedProfitCentreRepository, wrapping each model in
 * its matching DTO: ImportedProfitCentreDto for Import and ProfitCentreGuidIdDto for the Guid
 * lookup.
 */
using System;
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedProfitCentre;
using ZalsaLio.Core.Services.ImportedProfitCentre;

namespace ZalsaLio.Services.ImportedProfitCentre
{
    public class ImportedProfitCenterService : IImportedProfitCenterService
    {
        private readonly IImportedProfitCentreRepository _repository;

        public ImportedProfitCenterService(IImportedProfitCentreRepository repository)
        {
            _repository = repository;
        }

        public void Import(IImportedProfitCenterModel model)
        {
            _repository.Import(new ImportedProfitCentreDto(model));
        }

        public void DeleteAll(int companyId)
        {
            _repository.DeleteAll(companyId);
        }

        /// <summary>
        /// Returns the repository's nullable Guid as is; a null is passed through to the caller
        /// without substitution.
        /// </summary>
        public Guid? GetGuidId(IProfitCentreGuidIdModel model)
        {
            return _repository.GetGuidId(new ProfitCentreGuidIdDto(model));
        }
    }
}
