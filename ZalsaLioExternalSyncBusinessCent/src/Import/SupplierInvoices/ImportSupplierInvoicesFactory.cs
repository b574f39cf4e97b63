/*
 * Chosen for configs whose ResourceType is the Business Central supplier-invoices import type.
 * Each Create builds the invoice config and an API client from it. It returns an import that also
 * receives the shared project-segment parser, which none of the other factories here take.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.SupplierInvoices
{
    public class ImportSupplierInvoicesFactory : IExternalSyncFactory
    {
        private readonly IImportedSupplierInvoiceService _service;
        private readonly IProjectSegmentsParser _projectSegmentsParser;

        public ImportSupplierInvoicesFactory(IImportedSupplierInvoiceService service, IProjectSegmentsParser projectSegmentsParser)
        {
            _service = service;
            _projectSegmentsParser = projectSegmentsParser;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType is (int)ExternalSyncType.ImportBusinessCentralSupplierInvoices;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // The config and client are built on each call, so every import gets its own client
            // tied to that sync config's settings.
            var config = new ImportSupplierInvoicesConfig(syncConfig);
            var apiClient = new BusinessCentralApiClient(config);
            return new ImportSupplierInvoices(config, apiClient, _service, _projectSegmentsParser);
        }
    }
}
