using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
using ZalsaLio.Core.Services.ImportedCustomer;
using System.Linq;

namespace ZalsaLio.ExternalSync.BL.Import.Customers
{
    /// <summary>
    /// Fetches all Company's customers from the API and imports them to imported customer.
    /// </summary>
    public class ImportCustomersIntegration : BaseExternalSync
    {
        private readonly ImportCustomersConfig _config;
        private readonly IBjornLundenApiClient _client;
        private readonly IImportedCustomerService _importService;

        public ImportCustomersIntegration(ImportCustomersConfig config, IBjornLundenApiClient client, IImportedCustomerService importService)
        {
            _config = config;
            _client = client;
            _importService = importService;
        }

        public override IExternalSyncResult Run()
        {
            // .Result blocks until the request ends. A failed request surfaces here as an
            // AggregateException and stops the run.
            var customersFromApi = _client.List<CustomerResponse>(new Endpoint(_config.Url, $"customer")).Result.ToList();

            if (!customersFromApi.Any())
            {
                return NoChanges();
            }

            // On resync, the company's imported customers are deleted only once the API has listed
            // some, and are replaced by them; a failed or empty fetch leaves them as they are.
            if (_config.Resync)
            {
                _importService.DeleteAll(_config.CompanyId);
            }

            foreach (var customer in customersFromApi)
            {
                _importService.Import(new ImportCustomerModel(customer, _config));
            }

            return CompletedWithChanges();
        }
    }
}
