/*
 * Starts a background thread that runs the phone call service pass forever, logging any exception
 * and pausing for Interval between passes. Start should be called once, since each call starts
 * another looping thread.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Services;
using ZalsaLio.Core.Infrastructure.UnsentPhoneCall;
using ZalsaLio.Core.SharedKernel.BackgroundWorker;
using System;
using System.Globalization;
using System.Threading;

namespace ZalsaLio.BackgroundWorkers.PhoneCall.Workers
{
    public class SendPhoneCallWorker : IBackgroundWorker
    {
        #region Fields
        private readonly CultureInfo _culture;
        private readonly IPhoneCallService _phoneCallService;
        private readonly ILogger _logger;
        #endregion

        #region Properties
        public TimeSpan Interval => TimeSpan.FromSeconds(10);
        #endregion

        #region Constructor
        public SendPhoneCallWorker(IPhoneCallService phoneCallService, ILogger<SendPhoneCallWorker> logger)
        {
            _phoneCallService = phoneCallService;
            _culture = new CultureInfo("sv-SE", false);
            _logger = logger;
        }
        #endregion

        #region Start
        public void Start()
        {
            // The %s format prints only the seconds component of Interval, so 10 seconds shows as
            // 10 but 90 seconds would show as 30.
            _logger.LogInformation(string.Format("Starting background worker {0} (running every {1:%s} seconds).", nameof(SendPhoneCallWorker), Interval));
            // The async lambda becomes a void delegate, so after the first await the loop may
            // continue on thread-pool threads rather than this one.
            var thread = new Thread(
                async () =>
                {
                    while (true)
                    {
                        try
                        {
                            await _phoneCallService.SendPhoneCallAsync();
                        }
                        catch (Exception ex)
                        {
                            _logger.LogError(ex, ex.Message);
                        }
                        // The pause follows each pass, so passes start Interval plus the pass
                        // duration apart.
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
        #endregion
    }
}
