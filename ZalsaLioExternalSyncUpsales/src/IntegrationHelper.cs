/*
 * Wraps HTTP access to the Upsales API for the import code. A single static instance is kept and
 * rebuilt only when the requested base URL and API key differ from the current ones; the config
 * overload also compares the second base URL. So consecutive calls for the same config reuse one
 * instance. GetJson sends the token and caller parameters to BASE_URL and deserializes the reply
 * with Json.NET, while GetPowerJson and DownloadData target POWER_BASE_URL. Path constants are
 * appended directly to a base URL, so that base URL must end with a separator.
 */
using Newtonsoft.Json;
using Serilog;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Net;
using System.Text;

namespace ZalsaLio.ExternalSync.Upsales {
    internal class IntegrationHelper {
        #region Singleton Pattern

        /// <summary>
        /// Relative paths appended to a base URL. The trailing '/' lets DownloadData append a file
        /// id directly.
        /// </summary>
        public const string API_PRODUCT = "products/";
        public const string API_ORDER = "orders/";
        public const string API_ACCOUNT = "accounts/";
        public const string API_DOWNLOAD = "resources/download/internal/";
        public const string API_FILES = "files/";

        /// <summary>
        /// Shared by all callers in the process. Instance replaces it whenever the credentials
        /// differ, so the last credentials used win.
        /// </summary>
        private static IntegrationHelper m_instance;

        #endregion

        #region Properties

        private string BASE_URL { get; set; }

        private string API_KEY { get; set; }

        /// <summary>
        /// Set only by the config constructor, from str_parameter4. The url/apiKey constructor
        /// leaves it null.
        /// </summary>
        private string POWER_BASE_URL { get; set; }

        #endregion

        #region Public Methods and Operators

        /// <summary>
        /// Compares str_parameter1, str_parameter2 and str_parameter4 with the cached instance and
        /// builds a new one on any difference.
        /// </summary>
        public static IntegrationHelper Instance(EntityFramework.ExternalSyncConfig syncConfig) {
            if (m_instance == null || !m_instance.CredentialsMatch(syncConfig)) {
                m_instance = new IntegrationHelper(syncConfig);
            }

            return m_instance;
        }

        /// <summary>
        /// Matching ignores POWER_BASE_URL, so an instance built from a config with the same URL
        /// and key is returned as is, its power URL included.
        /// </summary>
        public static IntegrationHelper Instance(string url, string apiKey) {
            if (m_instance == null || !m_instance.CredentialsMatch(url, apiKey)) {
                m_instance = new IntegrationHelper(url, apiKey);
            }

            return m_instance;
        }

        public bool CredentialsMatch(EntityFramework.ExternalSyncConfig syncConfig) {
            return BASE_URL == syncConfig.str_parameter1 && API_KEY == syncConfig.str_parameter2 && POWER_BASE_URL == syncConfig.str_parameter4;
        }

        public bool CredentialsMatch(string url, string apiKey) {
            return BASE_URL == url && API_KEY == apiKey;
        }

        /// <summary>
        /// str_parameter1 is the base URL, str_parameter2 the API key and str_parameter4 the power
        /// base URL.
        /// </summary>
        private IntegrationHelper(EntityFramework.ExternalSyncConfig syncConfig) {
            this.BASE_URL = syncConfig.str_parameter1;
            this.POWER_BASE_URL = syncConfig.str_parameter4;
            this.API_KEY = syncConfig.str_parameter2;
        }

        private IntegrationHelper(string url, string apiKey) {
            this.BASE_URL = url;
            this.API_KEY = apiKey;
        }

        /// <summary>
        /// parameters may be null. The token is always sent as the 'token' query value, ahead of
        /// each parameter. WebClient.DownloadString throws WebException on an HTTP failure.
        /// </summary>
        public T GetJson<T>(string url, NameValueCollection parameters = null) {
            var json = string.Empty;
            using (var wc = new WebClient()) {
                wc.QueryString.Add("token", this.API_KEY);
                wc.Encoding = Encoding.UTF8;

                // str only feeds the log line and leaves out the token; the request itself uses
                // wc.QueryString.
                var str = "?";
                if (parameters != null) {
                    foreach (string key in parameters.AllKeys) {
                        wc.QueryString.Add(key, parameters[key]);
                        str += key + "=" + parameters[key] + "&";
                    }
                }

                // Substring drops the trailing '&', or the lone '?' when there are no parameters.
                // Example: active=1 and offset=0 log as '...products/?active=1&offset=0'.
                Log.Information("Getting upsales data " + this.BASE_URL + url + str.Substring(0, str.Length - 1));
                json = wc.DownloadString(this.BASE_URL + url);
            }

            return JsonConvert.DeserializeObject<T>(json);
        }

        /// <summary>
        /// Parameters are ready-made 'key=value' strings joined with '&amp;' and not escaped. The
        /// token entry is added to the list passed in, so the caller sees it there afterwards.
        /// </summary>
        public T GetPowerJson<T>(string url, List<string> parameters = null) {
            var json = string.Empty;
            using (var wc = new WebClient()) {
                wc.Encoding = Encoding.UTF8;
                if (parameters == null) {
                    parameters = new List<string>();
                }

                parameters.Add("token=" + this.API_KEY);
                var str = this.POWER_BASE_URL + url + "?" + string.Join("&", parameters.ToArray());
                // The log line leaves out the query string, token included.
                Log.Information("Get Files: " + this.POWER_BASE_URL + url);
                json = wc.DownloadString(str);
            }

            return JsonConvert.DeserializeObject<T>(json);
        }

        /// <summary>
        /// The file id is appended straight after url. For example, API_DOWNLOAD with 42 gives
        /// 'resources/download/internal/42' under POWER_BASE_URL. The token goes in the query
        /// string.
        /// </summary>
        public byte[] DownloadData(string url, int fileId) {
            using (var wc = new WebClient()) {
                wc.QueryString.Add("token", this.API_KEY);
                wc.Encoding = Encoding.UTF8;

                return wc.DownloadData(this.POWER_BASE_URL + url + fileId);
            }
        }

        #endregion
    }
}
