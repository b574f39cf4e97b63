/*
 * Runs the SMS service on a dedicated background thread in an endless loop: call SendSmsAsync, log
 * any exception, sleep for Interval, and repeat. Start launches the loop. The thread is marked as
 * background so it does not keep the process alive.
 */
using System;
using System.Globalization;
using System.Threading;
using Microsoft.Extensions.Logging;
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Services;
using ZalsaLio.Core.SharedKernel.BackgroundWorker;

namespace ZalsaLio.BackgroundWorkers.Sms.Workers
{
    public class SendSmsWorker : IBackgroundWorker
    {
        private readonly CultureInfo _culture = new CultureInfo("sv-SE", false);
        private readonly ISmsService _smsService;
        private readonly ILogger _logger;

        public SendSmsWorker(
            ISmsService smsService,
            ILogger<SendSmsWorker> logger)
        {
            _smsService = smsService;
            _logger     = logger;
        }

        public TimeSpan Interval => TimeSpan.FromSeconds(3);

        public void Start()
        {
            // The "%s" format prints only the seconds part of Interval, which here is 3.
            _logger.LogInformation(
                $"Starting background worker {nameof(SendSmsWorker)} (running every {Interval:%s} seconds).");
            
            // The lambda is async, so the thread's delegate returns at the first await that does
            // not finish at once, and the loop carries on in continuations.
            new Thread(async () =>
            {
                while (true)
                {
                    try
                    {
                        await _smsService.SendSmsAsync();
                    }
                    catch (Exception e)
                    {
                        // Caught so that one failed pass does not end the loop.
                        _logger.LogError(e, e.Message);
                    }

                    // The pause starts only after a pass ends, so passes never overlap and a slow
                    // pass delays the next one.
                    Thread.Sleep(Interval);
                }
                // ReSharper disable once FunctionNeverReturns
            })
            {
                Priority = ThreadPriority.Normal,
                CurrentCulture = _culture,
                CurrentUICulture = _culture,
                IsBackground = true
            }.Start();
        }
    }
}
