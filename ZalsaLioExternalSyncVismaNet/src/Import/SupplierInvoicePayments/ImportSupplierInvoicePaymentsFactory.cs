/*
 * Builds payment import jobs for configs whose ResourceType equals
 * ExternalSyncType.ImportVismaNetSupplierInvoicePayments. Create wraps the sync settings in a new
 * ImportSupplierInvoicePaymentsConfig and builds a VismaNetApiClient from it. It hands both, along
 * with the factory's single payment service, to a new ImportSupplierInvoicePayments job, so jobs
 * share the service but not the client.
 */
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;
namespace ZalsaLio.ExternalSync.VismaNet.Import.SupplierInvoicePayments;

public class ImportSupplierInvoicePaymentsFactory : IExternalSyncFactory
{
    private readonly IImportedSupplierInvoicePaymentService _service;

    public ImportSupplierInvoicePaymentsFactory(IImportedSupplierInvoicePaymentService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetSupplierInvoicePayments;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportSupplierInvoicePaymentsConfig(syncConfig);
        var client = new VismaNetApiClient(config);

        return new ImportSupplierInvoicePayments(config, client, _service);
    }
}   
