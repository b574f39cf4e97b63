/*
 * Imports supplier payment lines. It fetches supplier payments, keeps only those whose type is
 * exactly "Payment", and passes every line of each kept payment to the service as its own
 * ImportSupplierInvoicePaymentsModel. With Resync set, the company's stored payments are deleted
 * first, and the result reports whether at least one line was imported.
 */
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using System.Linq;
using Microsoft.Extensions.Logging;
using System.Collections.Generic;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
namespace ZalsaLio.ExternalSync.VismaNet.Import.SupplierInvoicePayments;

public class ImportSupplierInvoicePayments : BaseExternalSync
{
    private readonly ImportSupplierInvoicePaymentsConfig _config;
    private readonly IVismaNetApiClient _client;
    private readonly IImportedSupplierInvoicePaymentService _service;

    public ImportSupplierInvoicePayments(
        ImportSupplierInvoicePaymentsConfig config, 
        IVismaNetApiClient client, 
        IImportedSupplierInvoicePaymentService service)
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

        var endpoint = new Endpoint(_config.Url, "v1/supplierPayment") { LastModified = _config.FetchFrom };
        // The type check is a case-sensitive string comparison, so any other spelling or type
        // value is dropped before import.
        var wrappers = _client.List<SupplierInvoicePayment>(endpoint)
            .Result
            .Where(x => x.type=="Payment");

        var atLeastOne = false;
        foreach (var wrapper in wrappers)
        {
            foreach (var paymentLine in wrapper.PaymentLines)
            {
                _service.Import(new ImportSupplierInvoicePaymentsModel(_config, paymentLine));
                // The flag is set per line, not per payment, so a payment with no lines leaves it
                // unchanged.
                atLeastOne = true;
            }
        }

        return Completed(atLeastOne);
    }
}
