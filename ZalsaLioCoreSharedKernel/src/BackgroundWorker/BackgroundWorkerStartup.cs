/*
 * Starts every injected background worker in array order and logs before and after. With
 * BaseBackgroundWorker, Start only launches a thread and returns at once, so the closing log line
 * means the workers were launched, not that their work has finished.
 */
using Serilog;

namespace ZalsaLio.Core.SharedKernel.BackgroundWorker
{
    public class BackgroundWorkerStartup : IBackgroundWorkerStartup
    {
        private readonly IBackgroundWorker[] _backgroundWorkers;

        public BackgroundWorkerStartup(IBackgroundWorker[] backgroundWorkers)
        {
            _backgroundWorkers = backgroundWorkers;
        }

        public void StartAll()
        {
            Log.Information("Starting background workers.");
            foreach (var backgroundWorker in _backgroundWorkers)
            {
                backgroundWorker.Start();
            }
            Log.Information("All background workers started.");
        }
    }
}
