/*
 * Debug export that takes the valid positions from the Service singleton every five seconds, which
 * also empties its store, and appends them as one JSON line to a daily log file under the program
 * folder. Start never returns, so it needs its own thread. A static lock keeps concurrent writes
 * from interleaving in the file.
 */
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.Zennoto.Entities;
using ZalsaLio.ExternalSync.Zennoto.Interfaces;
using System;
using System.IO;
using System.Linq;

namespace ZalsaLio.ExternalSync.Zennoto
{
    /// <summary>
    /// Debug sender to save data to local file
    /// </summary>
    public class LogFileSender : ISender
    {
        private static string PROGRAM_FOLDER = AppDomain.CurrentDomain.BaseDirectory;
        private static string LOG_FOLDER = Path.Combine(PROGRAM_FOLDER, "gps export test");
        private static object logLock = new object();
        /// <summary>
        /// Month-day-year in the file name, so each local calendar day gets its own file.
        /// </summary>
        private const string LOG_DATEFORMAT = "MM-dd-yyyy";

        public LogFileSender()
        {
            
        }

        /// <summary>
        /// Starts infinite loop that sends the gps data
        /// </summary>
        public void Start()
        {
            while(true)
            {
                Send();
                System.Threading.Thread.Sleep(TimeSpan.FromSeconds(5));
            }
        }

        /// <summary>
        /// Fetch the data and send it to a file
        /// </summary>
        private void Send()
        {
            SendModel model = new SendModel(Service.Instance.FetchValidPosition());

            // Fetching has already cleared the store, so an empty batch writes nothing.
            if (!model.positions.Any())
            {
                return;
            }

            lock (logLock)
            {
                if (!Directory.Exists(LOG_FOLDER))
                {
                    Directory.CreateDirectory(LOG_FOLDER);
                }

                var sw = File.AppendText(Path.Combine(LOG_FOLDER, "gpsexport-" + DateTime.Now.ToString(LOG_DATEFORMAT) + ".log"));
                // Each line is local date and time, then the serialized SendModel.
                sw.WriteLine(DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToLongTimeString() + " - " + JsonConvert.SerializeObject(model));
                sw.Close();
            }
        }
    }
    
}
