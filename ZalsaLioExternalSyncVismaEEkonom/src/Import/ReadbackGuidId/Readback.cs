/*
 * Runs a readback by handing the raw sync config to the injected handler and reporting its boolean
 * result as executed.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId
{
    public class Readback : BaseExternalSync
    {
        private readonly IReadbackHandler _readbackHandler;
        private readonly ExternalSyncConfig _config;

        public Readback(IReadbackHandler readbackHandler, ExternalSyncConfig config)
        {
            _readbackHandler = readbackHandler;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            // The handler gets the whole ExternalSyncConfig. ReadbackStrategy later wraps it in a
            // ReadbackConfig for each readback.
            var executed = _readbackHandler.Execute(_config);
            return Completed(executed);
        }
    }
}
