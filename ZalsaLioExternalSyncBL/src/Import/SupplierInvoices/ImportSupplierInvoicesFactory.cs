/*
 * Claims sync configs whose resource type is supplier invoice import and builds the integration,
 * passing it a fresh config and API client per call plus the injected invoice service and project
 * segments parser.
 */
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;

namespace ZalsaLio.ExternalSync.BL.Import.SupplierInvoices;

public class ImportSupplierInvoicesFactory : IExternalSyncFactory
{
    private readonly IImportedSupplierInvoiceService _service;
    private readonly IProjectSegmentsParser _parser;

    public ImportSupplierInvoicesFactory(
        IImportedSupplierInvoiceService service,
        IProjectSegmentsParser parser)
    {
        _service = service;
        _parser = parser;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        // A missing resource type never matches.
        return externalSyncConfig.ResourceType.HasValue
               && externalSyncConfig.ResourceType.GetValueOrDefault() == (int)ExternalSyncResourceType.ImportSupplierInvoices;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportSupplierInvoicesConfig(syncConfig);
        // The client is built on the same config the integration reads.
        var client = new BjornLundenApiClient(config);
        return new ImportSupplierInvoicesIntegration(config, client, _service, _parser);
    }
}
