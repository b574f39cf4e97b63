/*
 * Imports customers for one company from Visma eEkonomi. On a resync it first deletes every
 * previously imported customer. It then fetches customers from the configured start point, which
 * is empty during a resync, and passes each to the imported-customer service. The run reports
 * whether any customer was imported.
 */
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Customers
{
    public class ImportCustomers : BaseExternalSync
    {
        private readonly IImportedCustomerService _importedCustomerService;
        private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;

        private readonly ImportCustomersConfig _config;

        public ImportCustomers(IVismaEEkonomiRepository vismaEEkonomiRepository, IImportedCustomerService importedCustomerService, ImportCustomersConfig config)
        {
            _vismaEEkonomiRepository = vismaEEkonomiRepository;
            _importedCustomerService = importedCustomerService;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            // Deletion runs first so it cannot remove customers imported in this run.
            if (_config.Resync)
            {
                _importedCustomerService.DeleteAll(_config.CompanyId);
            }

            var customers = _vismaEEkonomiRepository.GetCustomers(_config.FetchFrom);

            var hasImported = false;

            foreach (var customer in customers)
            {
                var wasImported = _importedCustomerService.Import(new ImportCustomerModel(customer, _config));

                if (wasImported)
                {
                    hasImported = true;
                }
            }

            // False when nothing was fetched or the service imported none of the customers.
            return Completed(hasImported);
        }
    }
}
