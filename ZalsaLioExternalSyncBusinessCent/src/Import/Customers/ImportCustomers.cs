/*
 * Runs a Business Central customer import for one company. On a resync it deletes the company's
 * stored customers. It then lists the customers endpoint, filtered on time_modified against
 * FetchFrom in UTC, wraps each record with the config in an ImportCustomersModel and hands it to
 * the customer service. The run completes with true only if at least one customer was imported.
 */
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Customers
{
    public class ImportCustomers : BaseExternalSync
    {
        private readonly ImportCustomersConfig _config;
        private readonly IBusinessCentralApiClient _client;
        private readonly IImportedCustomerService _service;

        public ImportCustomers(ImportCustomersConfig config, IBusinessCentralApiClient client, IImportedCustomerService service)
        {
            _config = config;
            _client = client;
            _service = service;
        }

        public override IExternalSyncResult Run()
        {
            if (_config.Resync)
                _service.DeleteAll(_config.CompanyId);

            const string path = "customers";
            var url = new Endpoint(_config.Url, path)
            {
                OdataFilter = new ODataFilter<Customer>(DateGreaterThan<Customer>.Value(a => a.time_modified, _config.FetchFrom.ToUniversalTime())).Build()
            };

            var imports = _client.List<Customer>(url).Result;

            var hasResult = false;
            foreach (var customer in imports)
            {
                _service.Import(new ImportCustomersModel(_config, customer));
                hasResult = true;
            }

            return Completed(hasResult);
        }
    }
}
