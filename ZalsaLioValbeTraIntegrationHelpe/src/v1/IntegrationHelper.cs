/*
 * Wraps a token-authenticated HTTP service: it logs in with a username and password, caches the
 * token until shortly before it expires, and offers JSON reads and file upload, download,
 * existence and delete calls. Each request method hands its work to SendWithToken as a callback
 * that receives an authorization header string. The Token property re-authenticates when the token
 * is missing or past its computed expiry, and AuthorizationHeader turns a token into the header
 * string.
 */
using Newtonsoft.Json;
using ZalsaLio.ValbeTra.IntegrationHelper.Extensions.Webclient;
using ZalsaLio.ValbeTra.Models;
using ZalsaLio.ValbeTra.Models.Authentication.ResponseModels;
using Serilog;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Net;
using System.Web;

namespace ZalsaLio.ValbeTra.IntegrationHelper.v1
{
    public partial class IntegrationHelper
    {
        private Token m_token = null;

        /// <summary>
        /// Holds a single cached instance; Instance replaces it whenever the base URL, username or
        /// password differs, which also drops the old token.
        /// </summary>
        private static IntegrationHelper m_instance;

        public string BASE_URL { get; private set; }

        public string USERNAME { get; private set; }

        string PASSWORD { get; set; }

        Token Token
        {
            get
            {
                // Before the first login the expiry is DateTime.MinValue, which forces
                // authentication on first access; if Authenticate fails, m_token stays null and
                // null is returned.
                if (token_expire < DateTime.Now)
                    m_token = null;

                if (m_token == null)
                    Authenticate();

                return m_token;
            }
            set
            {
                m_token = value;
            }
        }


        public static IntegrationHelper Instance(string baseUrl, string username, string password)
        {
            if (m_instance == null || !m_instance.CredentialsMatch(baseUrl, username, password))
                m_instance = new IntegrationHelper(baseUrl, username, password);

            return m_instance;
        }


        public bool CredentialsMatch(string baseUrl, string username, string password)
        {
            return BASE_URL == baseUrl && USERNAME == username && PASSWORD == password;
        }

        private DateTime token_expire = DateTime.MinValue;

        private IntegrationHelper(string baseUrl, string username, string password)
        {
            // BASE_URL is concatenated directly with relative paths, so it needs its trailing
            // slash.
            this.BASE_URL = baseUrl;
            this.USERNAME = username;
            this.PASSWORD = password;
        }

        public HttpStatusCode Authenticate()
        {
            Log.Information("Authenticate [" + BASE_URL + "Authentication/token]: " + USERNAME);
            string response = string.Empty;
            var reqparm = new System.Collections.Specialized.NameValueCollection
            {
                { "Username", USERNAME },
                { "Password", PASSWORD },
                { "Grant_Type", "password" }
            };
            // Builds the form body by hand and URL-encodes only the values; for example, the
            // password a&b becomes Password=a%26b.
            var reqBody = string.Join("&", reqparm.AllKeys.Select(a => a + "=" + HttpUtility.UrlEncode(reqparm[a])));
            try
            {
                using(var client = new WebClient())
                {
                    client.Headers.Add(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded");
                    response = client.UploadString(BASE_URL + "Authentication/token", "POST", reqBody);
                    m_token = (JsonConvert.DeserializeObject<Token>(response));
                    // The expiry is taken from the local clock when the response arrives and is
                    // shortened by TokenLifetime, so renewal happens ahead of the reported
                    // lifetime.
                    token_expire = DateTime.Now + TokenLifetime(m_token.expires_in);

                    Log.Information("Authenticate OK [{BaseUrl}]: {Username}, expires_in {ExpiresIn}", BASE_URL, USERNAME, m_token.expires_in);
                    return HttpStatusCode.OK;
                }
            }
            catch (WebException e)
            {
                Log.Error(e, e.Message);
                // Failure does not throw: the HTTP status is returned, or 0 when there was no HTTP
                // response at all, and m_token is left as it was.
                return (e.Response as HttpWebResponse)?.StatusCode ?? 0;
            }
        }

        public T GetJson<T>(string url, object requestObj = null)
        {
            Log.Information("Get: " + BASE_URL + url);
            var reqparm = new NameValueCollection();
            // Every public property with a non-null value becomes a query parameter through
            // ToString, which WebClient appends to the address; for example, page = 2 with a null
            // q yields only page=2.
            requestObj?.GetType().GetProperties().ToList().ForEach(pi =>
            {
                object value = pi.GetValue(requestObj, null);
                if (value != null) reqparm.Add(pi.Name, value.ToString());
            });

            return SendWithToken<T>(authorization =>
            {
                using(var client = new WebClient())
                {
                    client.Encoding = System.Text.Encoding.UTF8;
                    client.Headers.Add(HttpRequestHeader.Authorization, authorization);
                    foreach (var key in reqparm.AllKeys)
                    {
                        client.QueryString.Add(key, reqparm[key]);
                    }
                    var response = client.DownloadString(BASE_URL + url);
                    Log.Information("Get " + url + " response: " + response);
                    return Newtonsoft.Json.JsonConvert.DeserializeObject<T>(response);
                }
            });
        }

        public void UploadFiles(string endpoint, IEnumerable<UploadFile> files)
        {
            // Each file costs one existence check first, and files already present under
            // endpoint/Filename are skipped; if none remain, no upload request is made.
            var uploadFiles = files.Where(x => !FileExists($"{endpoint}/{x.Filename}")).ToList();
            if (!uploadFiles.Any())
            {
                return;
            }

            // Records each stream's start offset before any bytes are written, using -1 for
            // streams that cannot seek.
            var startPositions = uploadFiles.Select(x => x.Stream.CanSeek ? x.Stream.Position : -1).ToList();

            SendWithToken<bool>(authorization =>
            {
                using (var client = new WebClient())
                {
                    client.UseDefaultCredentials = true;
                    client.Headers.Add(HttpRequestHeader.Authorization, authorization);
                    client.UploadFiles($"{BASE_URL}{endpoint}", uploadFiles);
                    return true;
                }
            }, () =>
            {
                // This callback returns false when any stream cannot be rewound; otherwise it puts
                // every stream back at its recorded offset so the same content can be written
                // again.
                if (startPositions.Any(x => x < 0))
                {
                    return false;
                }

                for (var i = 0; i < uploadFiles.Count; i++)
                {
                    uploadFiles[i].Stream.Position = startPositions[i];
                }

                return true;
            });
        }
        public byte[] DownloadFile(string url)
        {
            return SendWithToken<byte[]>(authorization =>
            {
                using(var client = new WebClient())
                {
                    client.Encoding = System.Text.Encoding.UTF8;
                    client.Headers.Add(HttpRequestHeader.Authorization, authorization);
                    // The bytes are returned as received; Encoding affects only string-based
                    // WebClient calls.
                    return client.DownloadData(BASE_URL + url);
                }
            });
        }

        public bool FileExists(string endpoint)
        {
            return SendWithToken<bool>((authorization) => SendFileRequest(endpoint, "GET", authorization));
        }

        public bool DeleteFile(string endpoint)
        {
            return SendWithToken<bool>(authorization => SendFileRequest(endpoint, "DELETE", authorization));
        }

        private bool SendFileRequest(string endpoint, string method, string authorization)
        {
            try
            {
                var request = WebRequest.Create($"{BASE_URL}{endpoint}");
                request.Headers.Add(HttpRequestHeader.Authorization, authorization);
                request.Method = method;

                using (var response = (HttpWebResponse)request.GetResponse())
                {
                        // Only 200 counts as success, so another 2xx code such as 204 yields
                        // false.
                        return response.StatusCode == HttpStatusCode.OK;
                }
            }
            catch (WebException webException)
            {
                var statusCode = StatusCode(webException);
                // Closing the error response frees its connection; then a 404 yields false, and
                // any other status, or none, rethrows the original WebException.
                webException.Response?.Close();

                if (statusCode == HttpStatusCode.NotFound)
                {
                    return false;
                }

                throw;
            }
        }

        private static string AuthorizationHeader(Token token)
        {
            if (token == null)
            {
                // A null token means Authenticate failed, since that method only logs its error;
                // this turns the failure into an exception.
                throw new InvalidOperationException("The authentication to the VALBETRA failed. Read the log for the error.");
            }
            return token.token_type + " " + token.access_token;
        }

        static HttpStatusCode? StatusCode(WebException e) => (e.Response as HttpWebResponse)?.StatusCode;

        internal static TimeSpan TokenLifetime(long expiresIn)
        {
            // Subtracts a margin of half the lifetime, capped at 100 seconds: 3600 gives 3500 s,
            // 60 gives 30 s, and zero or a negative value gives 0, so the token counts as expired
            // at once.
            return TimeSpan.FromSeconds(Math.Max(0, expiresIn - Math.Min(100, expiresIn / 2)));
        }
    }
}
