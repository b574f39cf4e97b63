/*
 * Builds the invoice import for sync configurations whose ResourceType is ImportInvoices, which is
 * what AppliesTo tests. Create wraps the configuration and builds a new API client from it. It
 * gives both to the integration along with the injected invoice service and project segment
 * parser, which every integration created here shares.
 */
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;

namespace ZalsaLio.ExternalSync.BL.Import.Invoices
{
    public class ImportInvoicesFactory : IExternalSyncFactory
    {
        private readonly IImportedInvoiceService _service;
        private readonly IProjectSegmentsParser _parser;

        public ImportInvoicesFactory(IImportedInvoiceService service, IProjectSegmentsParser parser)
        {
            _service = service;
            _parser = parser;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncResourceType.ImportInvoices;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportInvoicesConfig(syncConfig);
            var client = new BjornLundenApiClient(config);

            return new ImportInvoicesIntegration(config, client, _service, _parser);
        }
    }
}
