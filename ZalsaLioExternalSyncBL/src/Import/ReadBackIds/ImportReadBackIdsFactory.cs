/*
 * Builds the read-back sync for configs of that resource type, handing it the API client and the
 * sync and pre-invoice services it uses to find pending read backs and write invoice numbers back.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Import.ReadBackIds
{
    public class ImportReadBackIdsFactory : IExternalSyncFactory
    {
        private readonly IExternalSyncService _externalSyncService;
        private readonly IPreInvoiceService _preInvoiceService;

        /// <summary>
        /// Both services are injected once and shared by every integration this factory creates.
        /// </summary>
        public ImportReadBackIdsFactory(IExternalSyncService externalSyncService, IPreInvoiceService preInvoiceService)
        {
            _externalSyncService = externalSyncService;
            _preInvoiceService = preInvoiceService;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBjornLundenReadBackId;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // One config instance serves both as the client's authentication and as the
            // integration's settings.
            var config = new ImportReadBackIdsConfig(syncConfig);
            var client = new BjornLundenApiClient(config);

            return new ImportReadBackIdsIntegration(config, client, _externalSyncService, _preInvoiceService);
        }
    }
}
