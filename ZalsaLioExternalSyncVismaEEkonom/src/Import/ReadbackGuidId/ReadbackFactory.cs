/*
 * Handles sync configs whose ResourceType is the Visma readback. Every Readback it creates shares
 * the one injected handler and differs only in the sync config it carries.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;


namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId
{
    public class ReadBackFactory : IExternalSyncFactory
    {
        private readonly IReadbackHandler _handler;

        public ReadBackFactory(IReadbackHandler handler)
        {
            _handler = handler;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ResourceType.ReadBackVismaEEkonomi;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // Unlike the import factories, this builds no token manager or repository. It only
            // pairs the handler with the config.
            return new Readback(_handler, syncConfig);
        }
    }
}
