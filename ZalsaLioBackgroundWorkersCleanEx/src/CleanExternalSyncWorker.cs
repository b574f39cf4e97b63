/*
 * Runs a background thread that checks the time of day once a minute and, while it lies between
 * 04:00 and 04:30, asks the service to delete external syncs in chunks of 1000. Each call to Start
 * spawns another thread, and the loop never exits; errors from a pass are logged and the next
 * minute tries again.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.BackgroundWorker;
using System;
using System.Globalization;
using System.Threading;

namespace ZalsaLio.BackgroundWorkers.CleanExternalSync
{
    public class CleanExternalSyncWorker : IBackgroundWorker
    {
        private readonly CultureInfo _culture;
        private readonly ILogger _logger;
        private readonly ICleanExternalSyncsService _cleanExternalSyncsService;
        /// <summary>
        /// Both bounds are inclusive, so with a one-minute sleep the delete runs at most about 31
        /// times per night.
        /// </summary>
        private readonly TimeSpan _start = DateTime.Parse("04:00").TimeOfDay; // 04:00
        private readonly TimeSpan _end = DateTime.Parse("04:30").TimeOfDay; // 04:30
        private const int CHUNKS_TO_PROCESS = 1000;

        public CleanExternalSyncWorker(ICleanExternalSyncsService cleanExternalSyncsService, ILogger<CleanExternalSyncWorker> logger)
        {
            _cleanExternalSyncsService = cleanExternalSyncsService;
            _culture = new CultureInfo("sv-SE", false);
            _logger = logger;
        }

        public TimeSpan Interval => TimeSpan.FromMinutes(1); // Every minute

        public void Start()
        {
            _logger.LogInformation($"Starting background worker {nameof(CleanExternalSyncWorker)} (running every {Interval.TotalSeconds} seconds).");

            var thread = new Thread(() =>
            {

                while (true)
                {
                    TimeSpan current = _cleanExternalSyncsService.GetCurrentTime();

                    if (_start <= current && current <= _end)
                    {
                        try
                        {
                            _cleanExternalSyncsService.DeleteExternalSyncs(CHUNKS_TO_PROCESS);
                        }
                        catch (Exception ex)
                        {
                            _logger.LogError(ex, ex.Message);
                        }
                    }
                    // The sleep follows the work, so a slow delete stretches the gap between
                    // checks.
                    Thread.Sleep(Interval);
                }

            })
            {
                // A background thread does not keep the process alive at shutdown.
                Priority = ThreadPriority.Normal,
                CurrentCulture = _culture,
                CurrentUICulture = _culture,
                IsBackground = true
            };

            thread.Start();
        }
    }
}
