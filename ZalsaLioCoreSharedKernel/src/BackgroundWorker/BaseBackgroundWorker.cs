/*
 * Base class for periodic jobs. Start launches one background thread that runs the subclass's
 * Execute forever, sleeping for Interval between runs. Any exception from Execute is logged and
 * swallowed, so one failure does not end the loop. The thread runs with the configured culture,
 * Swedish by default, so formatting inside Execute does not depend on the host's settings. Because
 * IsBackground is true, the thread stops when the process exits rather than finishing its current
 * run.
 */
using System;
using System.Globalization;
using System.Threading;
using Microsoft.Extensions.Logging;

namespace ZalsaLio.Core.SharedKernel.BackgroundWorker
{
    public abstract class BaseBackgroundWorker<TWorker> : IBackgroundWorker
    {
        private readonly CultureInfo _culture;
        private readonly ILogger _logger;
        
        public abstract TimeSpan Interval { get; }

        protected BaseBackgroundWorker(ILogger logger, CultureInfo culture = default)
        {
            _logger = logger;
            // Passing null or omitting culture gives sv-SE with user overrides turned off, so
            // machine-level regional changes do not alter formatting.
            _culture = culture ?? new CultureInfo("sv-SE", false);
        }

        public void Start()
        {
            _logger.LogInformation($"Starting background worker {typeof(TWorker).Name} (running every {Interval.TotalSeconds} seconds).");
            
            var workerThread = new Thread((() =>
            {
                while (true)
                {
                    try
                    {
                        this.Execute();
                    }
                    catch (Exception ex)
                    {
                        _logger.LogError(ex, ex.Message);
                    }

                    // Interval is read again on each pass, so a subclass whose value changes
                    // affects the next sleep. The delay starts after Execute returns, so the real
                    // period is Execute's duration plus Interval.
                    Thread.Sleep(Interval);
                }
            }))
            {
                Priority = ThreadPriority.Normal,
                CurrentCulture = _culture,
                CurrentUICulture = _culture,
                IsBackground = true
            };

            workerThread.Start();
        }

        protected abstract void Execute();
    }
}
