/*
 * Runs an endless loop that, every five seconds, takes the current GPS positions and posts them as
 * JSON to a fixed endpoint. A reply whose code is not the success value is logged along with the
 * payload. Network errors are logged and the loop goes on. Any other exception ends the loop and
 * leaves Start.
 */
using Newtonsoft.Json;
using Melroro.Zennoto.Interfaces;
using MelroroLibrary.Logging;
using System;
using System.Linq;
using System.Net;
using System.Threading;

namespace Melroro.Zennoto
{
    public class Sender : ISender
    {
        private const string BASE_URL = "http://gps-receiver.example/datayard/api/data/save/";
        private const string PRODUCER_ID = "<PRODUCER_ID>";
        private const string CHANNEL_UID = "<CHANNEL_UID>";
        /// <summary>
        /// The reply's code field must equal this for a send to count as successful.
        /// </summary>
        private const string SUCCESS_CODE = "SUCCESS";

        public Sender()
        {
        }

        /// <summary>
        /// Blocks the calling thread for good: one send, then a five-second sleep, repeated.
        /// </summary>
        public void Start()
        {
            while (true)
            {
                try
                {
                    Send();
                }
                catch (WebException ex)
                {
                    // Only WebException is caught here, so a failed request does not stop the
                    // loop.
                    Log.Write(string.Format("Sending gps data to zennoto failed: {0} ", ex.Message), "zalsalio", true, true);
                }
                Thread.Sleep(TimeSpan.FromSeconds(5));
            }
        }

        private void Send()
        {
            var dataToSend = new SendModel(Service.Instance.FetchValidPosition());

            // When there are no positions, no request is made.
            if (!dataToSend.positions.Any())
                return;

            var url = new Uri(string.Format("{0}/{1}/{2}", BASE_URL, PRODUCER_ID, CHANNEL_UID));

            using (WebClient client = new WebClient())
            {
                client.UseDefaultCredentials = true;

                //Fixa header för skicka och ta emot json
                client.Headers.Add(HttpRequestHeader.ContentType, "application/json");
                client.Headers.Add(HttpRequestHeader.Accept, "application/json");

                // UploadString throws WebException on an error status, which Start catches and
                // logs.
                var response = client.UploadString(url, "POST", JsonConvert.SerializeObject(dataToSend));

                var resonseMessage = JsonConvert.DeserializeObject<ResponseModel>(response);

                if (resonseMessage.code != SUCCESS_CODE)
                {
                    // A rejected batch is logged with the raw reply and the data sent, and it is
                    // not sent again.
                    Log.Write("Sending gps data to zennoto failed", "zalsalio", true, true);
                    Log.Write(string.Format("Resonse from zennoto: {0} ", response), "zalsalio", true, true);
                    Log.Write(string.Format("Data sent: {0} ", JsonConvert.SerializeObject(dataToSend)), "zalsalio", true, true);
                }
            }
        }
    }

    /// <summary>
    /// Holds the one field of the reply that Send checks.
    /// </summary>
    public class ResponseModel
    {
        public string code { get; set; }
    }
}
