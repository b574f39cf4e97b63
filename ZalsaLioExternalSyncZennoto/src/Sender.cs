using Newtonsoft.Json;
using ZalsaLio.ExternalSync.Zennoto.Interfaces;
using Serilog;
using System;
using System.Linq;
using System.Net;

namespace ZalsaLio.ExternalSync.Zennoto
{
    /// <summary>
    /// Send gps data to zennoto using rest api
    /// </summary>
    public class Sender : ISender
    {
        /// <summary>
        /// The producer and channel ids are appended as path segments to build the POST address.
        /// </summary>
        private static readonly string BASE_URL = ZalsaLio.Core.Types.OutsideHost.Url("http://datayard.zennoto.se/datayard/api/data/save/");
        private const string PRODUCER_ID = "<PRODUCER_ID>";
        private const string CHANNEL_UID = "<CHANNEL_UID>";
        private const string SUCCESS_CODE = "SUCCESS";
        public Sender()
        {
        }

        /// <summary>
        /// Starts infinite loop that sends the gps data
        /// </summary>
        public void Start()
        {
            while (true)
            {
                // Each round drains the store, so positions that arrive during the five-second
                // sleep go out in the next round.
                try
                {
                    Send();
                }
                catch (Exception ex)
                {
                    Log.Error(ex, "Sending gps data to zennoto failed");
                }
                System.Threading.Thread.Sleep(TimeSpan.FromSeconds(5));
            }
        }

        /// <summary>
        /// Fetch the data and send it to zennoto 
        /// </summary>
        private void Send()
        {
            // fetch the valid data and set them inside the sendModel
            SendModel model = new SendModel(Service.Instance.FetchValidPosition());

            // if there are no valid positions there is nothing to send
            if (!model.positions.Any())
            {
                return;
            }

            // url
            Uri address = new Uri(BASE_URL + "/" + PRODUCER_ID + "/" + CHANNEL_UID);

            // simple webclient to send the data
            using (WebClient client = new WebClient())
            {
                // use login credentials of executing user
                client.UseDefaultCredentials = true;

                // set headers
                client.Headers.Add(HttpRequestHeader.ContentType, "application/json");
                client.Headers.Add(System.Net.HttpRequestHeader.Accept, "application/json");

                // serialize and upload data
                string responseString = client.UploadString(address, "POST", JsonConvert.SerializeObject(model));
                // Only the code field is read; other members of the reply are ignored when
                // deserializing.
                ResponseModel response = JsonConvert.DeserializeObject<ResponseModel>(responseString);

                // A failed reply is only logged. The positions were already taken out of the
                // store, so they are not sent again.
                if (response.code != SUCCESS_CODE)
                {
                    Log.Information("Sending gps data to zennoto failed");
                    Log.Information("Resonse from zennoto: " + responseString + " ");
                    // The full payload is logged so the rejected data can be inspected later.
                    Log.Information("Data sent: " + JsonConvert.SerializeObject(model) + " ");
                }
            }
        }
    }

   
}
