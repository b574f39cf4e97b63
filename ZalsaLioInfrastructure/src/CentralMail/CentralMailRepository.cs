/*
 * Wraps a remote mail service reached over HTTP. Each public method builds a new WebClient, adds
 * the optional secret header and calls api.asp under the configured base URL, passing an action
 * name, its arguments and the static hash as query parameters. Identifiers from GetAllMails can
 * then be passed to GetMailBlob, SetMailAsProcessed or SetMailAsRejected.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.Infrastructure.CentralMail;
using System;
using System.Linq;
using System.Net;

namespace ZalsaLio.Infrastructure.CentralMail
{
    public class CentralMailRepository : ICentralMailRepository
    {
        /// <summary>
        /// Shared by all instances and sent unchanged as the hash parameter on every request.
        /// </summary>
        static string _apiHash = "YOUR_API_HASH";
        private readonly string _apiCentral;
        private readonly string _centralSecret;
        /// <summary>
        /// apiCentral is concatenated directly with api.asp, so it must end with a path separator;
        /// centralSecret may be left null.
        /// </summary>
        public CentralMailRepository(string apiCentral, string centralSecret = null)
        {
            _apiCentral = apiCentral;
            _centralSecret = centralSecret;
        }

        /// <summary>
        /// Adds the header only when a non-empty secret was configured.
        /// </summary>
        private void AddSecret(WebClient webclient)
        {
            if (!string.IsNullOrEmpty(_centralSecret))
            {
                webclient.Headers["X-Melroro-Secret"] = _centralSecret;
            }
        }

        public string[] GetAllMails(string systemId, string mailAddresses)
        {
            var webclient = new System.Net.WebClient();
            AddSecret(webclient);
            webclient.BaseAddress = _apiCentral + "api.asp";
            webclient.QueryString.Add("action", "getmails");
            webclient.QueryString.Add("system_id", systemId);
            webclient.QueryString.Add("emails", mailAddresses);
            webclient.QueryString.Add("hash", _apiHash);

            var jsonResult = webclient.DownloadString("");
            // The body is split on commas and empty pieces are dropped, so a reply of 12,15,
            // yields two entries and an empty reply yields an empty array.
            return jsonResult.Split(',').Where(x=>!string.IsNullOrEmpty(x)).ToArray();
        }

        public byte[] GetMailBlob(int id)
        {
            var webclient = new System.Net.WebClient();
            AddSecret(webclient);
            webclient.BaseAddress = _apiCentral + "api.asp";
            webclient.QueryString.Add("action", "getmailblob");
            webclient.QueryString.Add("id", id.ToString());
            webclient.QueryString.Add("hash", _apiHash);

            return webclient.DownloadData("");
        }

        public void SetMailAsProcessed(int id)
        {
            var webclient = new System.Net.WebClient();
            AddSecret(webclient);
            webclient.BaseAddress = _apiCentral + "api.asp";
            webclient.QueryString.Add("action", "setprocessed");
            webclient.QueryString.Add("id", id.ToString());
            webclient.QueryString.Add("hash", _apiHash);
            // The response body is discarded; a failure shows up only as a thrown WebException.
            webclient.DownloadString("");
        }

        public void SetMailAsRejected(int id)
        {
            var webclient = new System.Net.WebClient();
            AddSecret(webclient);
            webclient.BaseAddress = _apiCentral + "api.asp";
            webclient.QueryString.Add("action", "setrejected");
            webclient.QueryString.Add("id", id.ToString());
            webclient.QueryString.Add("hash", _apiHash);
            webclient.DownloadString("");
        }
    }
}
