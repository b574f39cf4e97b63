/*
 * Starts one background thread per sync. Each thread calls Run, logs any exception that escapes,
 * sleeps 30 seconds and starts over, forever. The static Run(dsn) creates the status reader and
 * the sender on the same connection string and returns as soon as both threads have started.
 */
using ZalsaLio.ExternalSync.Postmark.Interfaces;
using ZalsaLio.ExternalSync.Postmark.ReadEmailStatus;
using ZalsaLio.ExternalSync.Postmark.SendEmail;
using Serilog;
using System;
using System.Globalization;
using System.Threading;

namespace ZalsaLio.ExternalSync.Postmark
{
    public class Startup
    {
        private readonly ISync[] _syncs;
        private readonly CultureInfo _culture;

        public Startup(ISync[] syncs)
        {
            _syncs = syncs;
            // Passing false turns off user overrides, so each thread formats dates and numbers
            // with plain sv-SE rules whatever the machine settings are.
            _culture = new CultureInfo("sv-SE", false);
        }

        /// <summary>
        /// Run syncronization in thread
        /// </summary>
        private void Run()
        {
            foreach (var sync in _syncs)
            {
                const int seconds = 30;
                // Each sync has its own thread and its own context per run, so reading statuses
                // and sending can happen at the same time.
                new Thread(() =>
                {
                    while (true)
                    {
                        try
                        {
                            sync.Run();
                        }
                        catch (Exception ex)
                        {
                            Log.Error(ex, ex.Message);
                        }
                        // The pause comes after each run whether it succeeded or not, so runs
                        // start every 30 seconds plus the time a run takes.
                        Thread.Sleep(TimeSpan.FromSeconds(seconds)); //Timeout some seconds
                    }
                })
                { Priority = ThreadPriority.Normal, CurrentCulture = _culture, CurrentUICulture = _culture, IsBackground = true }.Start();
            }
        }

        public static void Run(string dsn)
        {
            var start = new Startup(new ISync[]
            {
                    new ReadEmailStatusSync(dsn),
                    new SendEmailSync(dsn)
            });
            start.Run();
        }
    }
}
