/*
 * Runs one customer import: reads customers from the PrilaTra API, drops those without a customer
 * number, and passes the rest to the shared importer for the configured company. Run blocks on the
 * async import, collects progress lines in a MessageLogger section, logs the formatted text and
 * reports completion. Any exception is logged and turned into an error result carrying its JSON
 * form.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.CustomerImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.PrilaTra.Imports
{
    public class ImportCustomersSync : BaseExternalSync
    {
        private readonly ILogger<ImportCustomersSync> _logger;
        private readonly ImportCustomersConfig _config;
        private readonly IPrilaTraApiClient _api;
        private readonly ICustomerImporter _importer;

        public ImportCustomersSync(ILogger<ImportCustomersSync> logger, ImportCustomersConfig config, IPrilaTraApiClient api, ICustomerImporter importer)
        {
            _logger = logger;
            _config = config;
            _api = api;
            _importer = importer;
        }

        public override IExternalSyncResult Run()
        {
            try
            {
                var ml = new MessageLogger("MicrosoftEntra.UsersSync");
                var result = false;

                using (var section = ml.Section("Import Customers"))
                {
                    // GetAwaiter().GetResult() blocks until the import ends and rethrows its
                    // exception without an AggregateException wrapper, so the catch below sees the
                    // original exception.
                    result |= ImportCustomers(section).GetAwaiter().GetResult();
                }

                var message = ml.Format();
                _logger.LogInformation("{message}", message);
                return Completed(result);
            }
            catch (Exception ex)
            {
                var json = ex.ToMelroroJsonSafe(true);
                _logger.LogError(ex, "MicrosoftEntra.UsersSync: An error occured: {message}\n{json}", ex.Message, json);
                return Error(json);
            }
        }

        private async Task<bool> ImportCustomers(MessageLogger ml, CancellationToken cancellationToken = default)
        {
            // Blank or whitespace customer numbers are removed before counting, so the logged
            // count and the empty check below cover only usable records.
            var customers = (await _api.GetCustomers()).Where(c => !string.IsNullOrWhiteSpace(c.CustomerNumber)).ToList();
            ml.Add($"Read from PrilaTra: {customers.Count}");
            if (customers.Count == 0)
            {
                // A resync of no customers would deactivate every customer of the company.
                if (_config.Resync)
                    throw new InvalidOperationException("PrilaTra returned no customers. The resync did not deactivate any customer.");
                // Without resync an empty read returns false, which Run passes on to Completed.
                return false;
            }

            // Maps CustomerNumber to No, OrganizationName to Name and OrganizationNumber to
            // CorporateNo; the token is the default one, since Run passes none.
            var result = await _importer.Import(_config.CompanyId, customers.Select(c => new ExternalCustomer { No = c.CustomerNumber, Name = c.OrganizationName, CorporateNo = c.OrganizationNumber }).ToList(), _config.Resync, cancellationToken);
            ml.Add(result.ToString());
            return true;
        }
    }
}
