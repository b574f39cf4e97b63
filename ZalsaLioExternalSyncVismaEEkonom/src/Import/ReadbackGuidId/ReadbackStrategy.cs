/*
 * Sends one readback to the first readback factory that accepts it and runs what that factory
 * creates, using a ReadbackConfig built from the sync config.
 */
using System.Linq;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId
{
    public class ReadbackStrategy : IReadbackStrategy 
    {
        private readonly IReadbackFactory[] _factories;

        public ReadbackStrategy(IReadbackFactory[] factories)
        {
            _factories = factories;
        }

        public IExternalSyncReadbackIdResult Execute(ExternalSyncConfig externalSyncConfig, ExternalSyncReadBack readback)
        {
            // Array order decides which factory wins when more than one AppliesTo returns true.
            var factory = _factories.FirstOrDefault(x => x.AppliesTo(readback));
            var config = new ReadbackConfig(externalSyncConfig);

            // Returns null, without throwing, when no factory matches or Create returns null.
            return factory?.Create(config)?.Execute(readback);
        }
    }
}
