/*
 * Runs one supplier import. On a resync it first deletes all imported suppliers for the company.
 * It then fetches suppliers from Visma eEkonomi and passes each one to the import service, wrapped
 * in ImportSupplierModel. The result reports whether at least one import call returned true.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.Core.Services.ImportedSupplier;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Suppliers
{
    public class ImportSuppliers : BaseExternalSync
    {
        private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
        private readonly IImportedSupplierService _importedSupplierService;
        private readonly ImportSuppliersConfig _config;

        public ImportSuppliers(IVismaEEkonomiRepository vismaEEkonomiRepository, IImportedSupplierService importedSupplierService, ImportSuppliersConfig config)
        {
            _vismaEEkonomiRepository = vismaEEkonomiRepository;
            _importedSupplierService = importedSupplierService;

            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            // Deletion happens before fetching. On a resync FetchFrom is also null, so
            // GetSuppliers gets no start date.
            if (_config.Resync)
                _importedSupplierService.DeleteAll(_config.CompanyId);

            var suppliers = _vismaEEkonomiRepository.GetSuppliers(_config.FetchFrom);
            // Stays false when nothing comes back or every Import returns false. For example,
            // three suppliers that all return false give Completed(false).
            bool hasEntries = false;
            foreach (var supplier in suppliers)
            {
                if (_importedSupplierService.Import(new ImportSupplierModel(supplier, _config)))
                    hasEntries = true;
            }

            return Completed(hasEntries);
        }
    }
}
