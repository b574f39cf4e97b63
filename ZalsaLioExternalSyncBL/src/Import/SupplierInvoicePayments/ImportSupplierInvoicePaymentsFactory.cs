/*
 * Claims sync configs whose resource type is supplier invoice payment import and builds the
 * integration, with a fresh config and API client per call and the one injected payment service.
 */
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;

namespace ZalsaLio.ExternalSync.BL.Import.SupplierInvoicePayments;

public class ImportSupplierInvoicePaymentsFactory : IExternalSyncFactory
{
    private readonly IImportedSupplierInvoicePaymentService _service;

    public ImportSupplierInvoicePaymentsFactory(
        IImportedSupplierInvoicePaymentService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        // A missing resource type never matches.
        return externalSyncConfig.ResourceType.HasValue
               && externalSyncConfig.ResourceType.GetValueOrDefault() == (int)ExternalSyncResourceType.ImportSupplierInvoicePayments;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        // Client and integration are built on this same config object.
        var config = new ImportSupplierInvoicePaymentsConfig(syncConfig);
        var client = new BjornLundenApiClient(config);
        return new ImportSupplierInvoicePaymentsIntegration(config, client, _service);
    }
}
