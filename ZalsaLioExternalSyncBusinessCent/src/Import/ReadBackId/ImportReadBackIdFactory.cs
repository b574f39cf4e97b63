/*
 * Selects and builds the read-back job. AppliesTo matches sync configs whose ResourceType is
 * ImportBusinessCentralReadBackId. Create builds an ImportReadBackIdConfig from the sync config
 * and a Business Central client from that config. It passes in the four injected services, which
 * every job it creates shares.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Services.Attachment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.ReadBackId;

public class ImportReadBackIdFactory : IExternalSyncFactory
{
    private readonly IExternalSyncService _externalSyncService;
    private readonly IPreInvoiceService _preInvoiceService;
    private readonly ISupplierInvoiceService _supplierInvoiceService;
    private readonly IAttachmentService _attachmentService;

    public ImportReadBackIdFactory(
        IExternalSyncService externalSyncService,
        IPreInvoiceService preInvoiceService,
        ISupplierInvoiceService supplierInvoiceService,
        IAttachmentService attachmentService)
    {
        _externalSyncService = externalSyncService;
        _preInvoiceService = preInvoiceService;
        _supplierInvoiceService = supplierInvoiceService;
        _attachmentService = attachmentService;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBusinessCentralReadBackId;
    }

    /// <summary>
    /// Create does not call AppliesTo itself. A fresh config and client are made on each call,
    /// while the services are reused.
    /// </summary>
    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportReadBackIdConfig(syncConfig);
        var client = new BusinessCentralApiClient(config);
        return new ImportReadBackId(config, client, _externalSyncService, _preInvoiceService, _supplierInvoiceService, _attachmentService);
    }
}
