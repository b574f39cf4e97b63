/*
 * Sync factory for configs whose ResourceType is Export. It builds a new VismaEEkonomiExportSync
 * for each config, and every one of them shares the single handler injected here.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export
{
    public class VismaEEkonomiExportSyncFactory : IExternalSyncFactory
    {
        private readonly IVismaEEkonomiExportHandler _vismaEEkonomiExportHandler;

        public VismaEEkonomiExportSyncFactory(IVismaEEkonomiExportHandler vismaEEkonomiExportHandler)
        {
            _vismaEEkonomiExportHandler = vismaEEkonomiExportHandler;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            return new VismaEEkonomiExportSync(_vismaEEkonomiExportHandler, syncConfig);
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // ResourceType is stored as an int, so the enum is cast for the comparison; any other
            // resource type returns false.
            return externalSyncConfig.ResourceType == (int)ExternalSyncObjectType.Export;
        }
    }
}
