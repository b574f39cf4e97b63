/*
 * Forwards imported suppliers to IImportedSupplierRepository. Import wraps the model in an
 * ImportedSupplierDto and returns the repository's bool as is, and DeleteAll passes the company id
 * on unchanged.
 */
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedSupplier;
using ZalsaLio.Core.Services.ImportedSupplier;

namespace ZalsaLio.Services.ImportedSupplier
{
    public class ImportedSupplierService : IImportedSupplierService
    {
        private readonly IImportedSupplierRepository _repository;

        public ImportedSupplierService(IImportedSupplierRepository repository)
        {
            _repository = repository;
        }

        public bool Import(IImportedSupplierModel model)
        {
            return _repository.Import(new ImportedSupplierDto(model));
        }

        public void DeleteAll(int companyId)
        {
            _repository.DeleteAll(companyId);
        }
    }
}
