/*
 * Imports customers changed since the start point into the local customer store for one company.
 * Run first wipes that company's imported customers on a resync. It then lists customers from the
 * remote API, drops those flagged by configured attributes, imports active ones and disables the
 * rest. Finally it reports whether anything changed.
 */
namespace ZalsaLio.ExternalSync.VismaNet.Import.Customers;

using System.Collections.Generic;
using System.Linq;

using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

public class ImportCustomers : BaseExternalSync
{
    private readonly ImportCustomersConfig _config;

    private readonly IVismaNetApiClient _client;

    private readonly IImportedCustomerService _service;

    public ImportCustomers(ImportCustomersConfig config, IVismaNetApiClient client, IImportedCustomerService service)
    {
        _config = config;

        _client = client;

        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        // A resync deletes everything before the import, and FetchFrom then returns the fixed
        // start date, so the listing below brings back the full set again.
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        var endpoint = new Endpoint(_config.Url, "v1/customer")
        {
            // Returns customer with LastModified date after given date.
            LastModified = _config.FetchFrom
        };

        // Blocks on the asynchronous call, so a failed request surfaces here as an exception
        // rather than as an empty list.
        IEnumerable<Customer> response = _client.List<Customer>(endpoint).Result;

        var importHasChanges = false;
        foreach (var vismaNetCustomer in response)
        {
            if (MustIgnoreCustomer(vismaNetCustomer))
            {
                continue;
            }

            if (vismaNetCustomer.Status == "Active")
            {
                _service.Import(new ImportCustomersModel(_config, vismaNetCustomer));
                importHasChanges = true;
            }
            else
            {
                // Any status other than Active disables the customer, and the flag turns true only
                // when the service reports that it changed something.
                importHasChanges |= _service.DisableCustomer(vismaNetCustomer.Number, _config.CompanyId);
            }
        }

        return Completed(importHasChanges);
    }

    /// <summary>
    /// Returns true when the customer has an attribute whose id and value both equal one configured
    /// pair, so id A with value 1 matches pair A=1; the comparison is exact and case-sensitive.
    /// </summary>
    private bool MustIgnoreCustomer(Customer customer)
    {
        if (customer.Attributes == null || _config.IgnoreCustomersWithAttributes == null)
        {
            return false;
        }

        foreach (var attribute in _config.IgnoreCustomersWithAttributes)
        {
            if (customer.Attributes.Any(a => a.id == attribute.Key && a.value == attribute.Value))
            {
                return true;
            }
        }

        return false;
    }
}
