/*
 * Runs a background loop that calls the geoshape-rules service again and again on a dedicated
 * thread and sets the wait between calls from its result. Start creates the thread, and Run loops
 * forever: a true result resets the wait to 60 seconds, and a false result makes it longer. An
 * exception is logged and the loop keeps going. Interval exposes the current wait, and Thread
 * exposes the thread that Start created.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.BackgroundWorker;
using System;
using System.Globalization;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.GpsSummaryGeoshapeRuleInvoke
{
    public interface ITripsProcessGeoshapeRulesService
    {
        /// <summary>
        /// True means the pass succeeded and the worker goes back to the default wait. False makes
        /// the worker back off.
        /// </summary>
        Task<bool> Run();
        DateTime Now();
    }

    public class GpsSummaryGeoshapeRuleInvokeWorker : IBackgroundWorker
    {
        #region Constructors and Destructors
        public GpsSummaryGeoshapeRuleInvokeWorker(ITripsProcessGeoshapeRulesService service, ILogger<GpsSummaryGeoshapeRuleInvokeWorker> logger)
        {
            _service = service;
            _logger = logger;
            // Passing false for useUserOverride makes the culture ignore the machine user's
            // regional overrides.
            _culture = new CultureInfo("sv-SE", false);
        }
        #endregion

        #region IBackgroundWorker Members
        public TimeSpan Interval => _currentInterval;

        /// <summary>
        /// Null until Start has been called.
        /// </summary>
        public Thread Thread => _thread;

        /// <summary>
        /// The thread is a background thread, so the endless loop does not keep the process alive.
        /// All formatting on it uses the sv-SE culture.
        /// </summary>
        public void Start()
        {

            _logger.LogInformation("Starting background worker GpsSummaryGeoshapeRuleInvokeWorker.");

            _thread = new Thread(() => Run())
            {
                Priority = ThreadPriority.Normal,
                CurrentCulture = _culture,
                CurrentUICulture = _culture,
                IsBackground = true
            };
            _thread.Start();
        }

        public void Run()
        {
            while (true)
            {
                try
                {
                    // Waits synchronously on the dedicated thread, so two runs never overlap.
                    if(_service.Run().GetAwaiter().GetResult())
                    {
                        _currentInterval = DEFAULT_INTERVAL;
                    }
                    else
                    {
                        // Grows fourfold per consecutive failure: 60, 240, 960, 3840 seconds, up to
                        // the longest wait Thread.Sleep takes. A single success resets it to 60.
                        _currentInterval = TimeSpan.FromMilliseconds(Math.Min(_currentInterval.TotalMilliseconds * 4, int.MaxValue));
                        _logger.LogWarning("TripsProcessGeoshapeRulesService did not conclude successfully. Waiting for {seconds} seconds.", _currentInterval.TotalSeconds);
                    }
                }
                catch (Exception ex)
                {
                    // An exception leaves the current interval as it is, so it neither grows nor
                    // resets.
                    _logger.LogError(ex, ex.Message);
                }

                // The sleep comes after the call, so the first run starts as soon as the thread
                // starts.
                Thread.Sleep(_currentInterval);
            }
        }
        #endregion
        
        #region Fields
        private static readonly TimeSpan DEFAULT_INTERVAL = TimeSpan.FromSeconds(60);
        private readonly ILogger _logger;
        private readonly ITripsProcessGeoshapeRulesService _service;
        private readonly CultureInfo _culture;

        private Thread _thread;
        /// <summary>
        /// Starts at 60 seconds. Only the loop in Run changes it.
        /// </summary>
        private TimeSpan _currentInterval = DEFAULT_INTERVAL;
        #endregion

    }
}
