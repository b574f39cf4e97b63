/*
 * Builds supplier invoice import jobs for configs whose ResourceType equals
 * ExternalSyncType.ImportVismaNetSupplierInvoices. Unlike the other factories here, it also holds
 * a project segments parser, which it passes with the shared invoice service to each new
 * ImportSupplierInvoices job. The config and API client are created fresh on every Create call.
 */
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;
namespace ZalsaLio.ExternalSync.VismaNet.Import.SupplierInvoices;

public class ImportSupplierInvoicesFactory : IExternalSyncFactory
{
    private readonly IImportedSupplierInvoiceService _service;
    private readonly IProjectSegmentsParser _projectSegmentsParser;

    public ImportSupplierInvoicesFactory(IImportedSupplierInvoiceService service,IProjectSegmentsParser projectSegmentsParser)
    {
        _service = service;
        _projectSegmentsParser = projectSegmentsParser;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetSupplierInvoices;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportSupplierInvoicesConfig(syncConfig);
        var client = new VismaNetApiClient(config);

        return new ImportSupplierInvoices(config, client, _service, _projectSegmentsParser);
    }
}
