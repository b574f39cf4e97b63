/*
 * Sends active-user statistics about every ten minutes from a background thread. Start runs an
 * endless loop that wakes every Interval and checks whether the local clock's minute is a multiple
 * of ten. On a match it calls the active user service, then waits a minute so the same minute
 * cannot trigger a second send. Failures are logged and the loop keeps running.
 */
using System;
using System.Globalization;
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.Core.Services.ActiveUser;
using ZalsaLio.Core.SharedKernel.BackgroundWorker;
using ZalsaLio.Core.SharedKernel.Configuration;

using Microsoft.Extensions.Logging;

namespace ZalsaLio.BackgroundWorkers.ActiveUsers
{
    public class ActiveUsersWorker : IBackgroundWorker
    {
        #region Proeprties

        private readonly CultureInfo _culture;
        private readonly IActiveUserService _activeUserService;
        private readonly ISystemOptions _systemOptions;
        private readonly ILogger _logger;
        /// <summary>
        /// Polling every thirty seconds means each clock minute is checked at least once.
        /// </summary>
        private const double INTERVAL_IN_SECONDS = 30;

        #endregion

        #region Contructor

        /// <summary>
        /// Instantiates a background worker class that sends active user statistics.
        /// </summary>
        public ActiveUsersWorker(ILogger<ActiveUsersWorker> logger, IActiveUserService activeUserService, ISystemOptions systemOptions)
        {
            this._culture = new CultureInfo("sv-SE", false); //ISO 8601
            this._logger = logger;
            this._activeUserService = activeUserService;
            _systemOptions = systemOptions;
        }
        #endregion

        #region Methods

        /// <summary>
        /// How frequently the worker checks the time.
        /// </summary>
        public TimeSpan Interval
        {
            get { return TimeSpan.FromSeconds(INTERVAL_IN_SECONDS); }
        }

        /// <summary>
        /// Starts the worker thread.
        /// </summary>
        public void Start()
        {
            // The %s custom format prints only the seconds component of the TimeSpan, so this
            // shows 30.
            _logger.LogInformation(string.Format("Starting background worker {0} (running every {1:%s} seconds).", nameof(ActiveUsersWorker), Interval));
            var thread = new Thread(async () =>
            {
                while (true)
                {
                    try
                    {
                        // Only minutes 0, 10, 20, 30, 40 and 50 match: at 14:20 a send happens,
                        // and at 14:25 nothing does.
                        if (DateTime.Now.Minute == 0 || DateTime.Now.Minute == 10 || DateTime.Now.Minute == 20 || DateTime.Now.Minute == 30 || DateTime.Now.Minute == 40 || DateTime.Now.Minute == 50)
                        {
                            await _activeUserService.SendStatistics();
                            // The 60-second wait moves past the matched minute. With the sleep
                            // below, the next check comes at least 90 seconds later.
                            await Task.Delay(1000 * 60); 
                        }
                    }
                    catch (Exception ex)
                    {
                        // Exceptions from the send are logged and swallowed, so one failure does
                        // not end the polling loop.
                        _logger.LogError(ex, ex.Message);
                    }
                    Thread.Sleep(Interval);
                }
            })
            {
                Priority = ThreadPriority.Normal,
                CurrentCulture = this._culture,
                CurrentUICulture = this._culture,
                IsBackground = true
            };
            thread.Start();
        }
        #endregion
    }
}
