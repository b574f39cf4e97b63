/*
 * Every five seconds, takes the positions returned by Service.Instance.FetchValidPosition, wraps
 * them in a SendModel and appends them as JSON, after a local date-time prefix, to a daily log
 * file under the program folder. Empty batches are skipped. A static lock serializes file writes
 * across all instances.
 */
using Newtonsoft.Json;
using Melroro.Zennoto.Interfaces;
using System;
using System.IO;
using System.Linq;
using System.Threading;

namespace Melroro.Zennoto
{
    public class LogFileSender : ISender
    {
        private static string PROGRAM_FOLDER = AppDomain.CurrentDomain.BaseDirectory;
        private static string LOG_FOLDER = Path.Combine(PROGRAM_FOLDER, "gps export test");
        private static object logLock = new object();
        private const string LOG_DATEFORMAT = "MM-dd-yyyy";

        public LogFileSender()
        {
        }

        public void Start()
        {
            // Start never returns, so it blocks whichever thread calls it.
            while (true)
            {
                Send();
                Thread.Sleep(TimeSpan.FromSeconds(5));
            }
        }

        private void Send()
        {
            var dataToSend = new SendModel(Service.Instance.FetchValidPosition());

            if (!dataToSend.positions.Any())
                return;

            lock (logLock)
            {
                if (!Directory.Exists(LOG_FOLDER))
                {
                    Directory.CreateDirectory(LOG_FOLDER);
                }

                // The file name embeds the current date in MM-dd-yyyy form, so each day's batches
                // land in a separate file, which AppendText creates if missing.
                StreamWriter sw = File.AppendText(Path.Combine(LOG_FOLDER, string.Format("gpsexport-{0}.log", DateTime.Now.ToString(LOG_DATEFORMAT))));
                sw.WriteLine(DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToLongTimeString() + " - " + JsonConvert.SerializeObject(dataToSend));
                sw.Close();
            }
        }
    }
}
