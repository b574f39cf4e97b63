/*
 * Imports suppliers from the v1/supplier endpoint. For each supplier it builds a PaymentMethods
 * mapping from the configured payment method map and the supplier's own payment method details,
 * then imports an ImportSuppliersModel. A resync first deletes the company's stored suppliers, and
 * the result tells whether any supplier was imported.
 */
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using ZalsaLio.Core.Services.ImportedSupplier;
using ZalsaLio.Core.SharedKernel.ExternalSync;
namespace ZalsaLio.ExternalSync.VismaNet.Import.Suppliers;

public class ImportSuppliers : BaseExternalSync
{
    private readonly ImportSuppliersConfig _config;
    private readonly IVismaNetApiClient _client;
    private readonly IImportedSupplierService _service;

    public ImportSuppliers(
        ImportSuppliersConfig config, 
        IVismaNetApiClient client, 
        IImportedSupplierService service)
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        var endpoint = new Endpoint(_config.Url, "v1/supplier") { LastModified = _config.FetchFrom };
        var wrappers = _client.List<ApiClient.Import.Supplier>(endpoint);

        var atLeastOne = false;
        foreach (var supplier in wrappers.Result)
        {
            // _config.PaymentMethods re-parses the configuration parameter on every access, so it
            // is parsed once per supplier.
            var mappedPaymentMethods = new PaymentMethods(_config.PaymentMethods, supplier.SupplierPaymentMethodDetails);

            _service.Import(new ImportSuppliersModel(_config, supplier, mappedPaymentMethods));
            atLeastOne = true;
        }
        
        return Completed(atLeastOne);
    }
}
