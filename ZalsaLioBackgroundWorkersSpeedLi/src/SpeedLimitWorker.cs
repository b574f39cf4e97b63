/*
 * Background worker that, when the ISA meta settings enable it, starts a dedicated background
 * thread that runs a speed limit batch of 1000 coordinates in an endless loop, sleeping for
 * Interval between runs. Start reads the settings once: if the active flag is not "1" or the
 * connection string setting is absent, it returns without starting a thread. Each run is waited on
 * for TimeOutInterval; a timeout is only logged, and the task is not cancelled.
 */
using ZalsaLio.Core.SharedKernel.BackgroundWorker;
using ZalsaLio.BackgroundWorkers.SpeedLimit.Service;
using ZalsaLio.Core.Services.SystemConfiguration;
using Microsoft.Extensions.Logging;
using System;
using System.Globalization;
using System.Linq;
using System.Threading;

namespace ZalsaLio.BackgroundWorkers.SpeedLimit
{
    public class SpeedLimitWorker : IBackgroundWorker
    {
        private readonly CultureInfo _culture;
        private readonly ISpeedLimitService _speedLimitService;
        private readonly ILogger _logger;
        private readonly ISystemConfigurationService _configuration;

        private const double INTERVAL_IN_SECONDS = 10;
        private const int CHUNKS_TO_PROCESS = 1000;
        public SpeedLimitWorker(ISpeedLimitService speedLimitService,
            ILogger<SpeedLimitWorker> logger,
            ISystemConfigurationService configuration)
        {
            _culture = new CultureInfo("sv-SE", false);
            _speedLimitService = speedLimitService;
            _logger = logger;
            _configuration = configuration;
        }

        public TimeSpan Interval => TimeSpan.FromSeconds(INTERVAL_IN_SECONDS);
        /// <summary>
        /// Static, so all instances share it. It is reset to Interval after each run that throws
        /// nothing and grown by CalculateTimeOut after a failure.
        /// </summary>
        private static TimeSpan TimeOutInterval { get; set; }

        public void Start()
        {
            var settings = _configuration.GetAllMetaSettings().ToList();
            var systemISAActive = settings.FirstOrDefault(x => x.Property == "system_isa_active")?.Value;
            if (systemISAActive != "1")
            {
                return;
            }

            var connectionString = settings.FirstOrDefault(x => x.Property == "system_isa_connectionstring");
            if (connectionString == null)
            {
                return;
            }

            _logger.LogInformation($"Starting background worker {nameof(SpeedLimitWorker)} (running every {Interval:%s} seconds).");
            var thread = new Thread(() =>
            {
                while (true)
                {
                    try
                    {
                        // Wait rethrows a faulted task's exceptions inside an AggregateException,
                        // which the first catch below handles. A timeout makes Wait return false,
                        // which is logged while the task keeps running.
                        if (!System.Threading.Tasks.Task.Run(() => _speedLimitService.ProcessCoordinatesAsync(connectionString, CHUNKS_TO_PROCESS)).Wait(TimeOutInterval))
                        {
                            _logger.LogInformation($"{nameof(SpeedLimitWorker)} did not complete a task within {INTERVAL_IN_SECONDS} seconds as expected.");
                        }
                        TimeOutInterval = Interval;
                    }
                    catch (AggregateException ex)
                    {
                        CalculateTimeOut();
                        foreach (var e in ex.InnerExceptions)
                        {
                            _logger.LogError(e, $"{nameof(SpeedLimitWorker)} encountered an error. Retrying in {TimeOutInterval} seconds", nameof(SpeedLimitWorker));
                        }
                    }
                    catch (Exception ex)
                    {
                        CalculateTimeOut();
                        _logger.LogError(ex, $"{nameof(SpeedLimitWorker)} encountered an error. Retrying in {TimeOutInterval.TotalSeconds} seconds.");
                    }
                    // The thread sleeps for Interval on every path, whatever the outcome;
                    // TimeOutInterval only changes how long the next run is waited on.
                    Thread.Sleep(Interval);
                }
            })
            {
                Priority = ThreadPriority.Normal,
                CurrentCulture = _culture,
                CurrentUICulture = _culture,
                IsBackground = true
            };
            thread.Start();
        }

        /// <summary>
        /// Multiplies the wait by six while it is under three hours. For example, 10 s grows to 60,
        /// 360, 2160 and then 12960 s (3.6 hours), after which it stops growing.
        /// </summary>
        private static void CalculateTimeOut()
        {
            if (TimeOutInterval.TotalHours < 3)
            {
                TimeOutInterval = TimeSpan.FromSeconds(TimeOutInterval.TotalSeconds * 6);
            }
        }
    }
}
