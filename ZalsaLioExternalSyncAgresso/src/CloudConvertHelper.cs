/*
 * Posts files to a conversion service and gets them back as PDF bytes, and asks the same service
 * how many minutes the key has left. One instance is kept in a static field. CreateInstance builds
 * it, and replaces it whenever the endpoint or key differ. Instance only returns it, so
 * CreateInstance must run first. Both calls send API_KEY and use paths under ENDPOINT.
 */
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.Agresso.Import.Models.CloudConvert;
using Serilog;
using System;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using System.Text;

namespace ZalsaLio.ExternalSync.Agresso
{
    public class CloudConvertHelper
    {
        // Singleton for now
        private static CloudConvertHelper m_instance;

        private string API_KEY { get; set; }

        private string ENDPOINT { get; set; }

        private CloudConvertHelper(string endpoint, string apiKey)
        {
            ENDPOINT = endpoint;
            API_KEY = apiKey;
        }

        public static CloudConvertHelper CreateInstance(string endpoint, string apiKey)
        {
            // The cached instance is reused only while both values match exactly; any change swaps
            // it for every later caller of Instance.
            if (m_instance == null || !m_instance.CredentialsMatch(endpoint, apiKey))
            {
                m_instance = new CloudConvertHelper(endpoint, apiKey);
            }
            return m_instance;
        }

        public static CloudConvertHelper Instance()
        {
            if (m_instance == null)
            {
                throw new Exception("Need to create instance of CloudConvertHelper first");
            }
            return m_instance;
        }

        public bool CredentialsMatch(string endpoint, string apiKey)
        {
            return ENDPOINT == endpoint && API_KEY == apiKey;
        }

        /// <summary>
        /// Sends the base64 content in one JSON POST to ENDPOINT/convert and returns the whole
        /// response body as the converted file.
        /// </summary>
        public byte[] ConvertToPDF(string data, string filename)
        {
            // The input format is the extension without its dot, so "report.docx" gives "docx". A
            // name with no extension gives an empty extension, and Substring(1) then throws.
            var request = new ConvertRequest
            {
                apikey = API_KEY,
                download = true,
                file = data,
                filename = filename,
                input = "base64",
                outputformat = "pdf",
                inputformat = Path.GetExtension(filename).Substring(1),
                wait = true
            };
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(ENDPOINT + "/convert");
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";
            // Allows five minutes (300000 ms) for the response, and the same again for each read
            // or write on its streams.
            httpWebRequest.Timeout = 300000 /*ms*/;
            httpWebRequest.ReadWriteTimeout = 300000 /*ms*/;


            using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
            {
                string json = JsonConvert.SerializeObject(request);
                streamWriter.Write(json);
                streamWriter.Flush();
                streamWriter.Close();
            }

            using (var stream = new MemoryStream())
            {
                try
                {
                    var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse();
                    httpResponse.GetResponseStream().CopyTo(stream);
                    return stream.ToArray();
                }
                catch (Exception ex)
                {
                    // The key is cleared before the request is logged so it does not reach the
                    // log; the file content and the other fields are still written.
                    request.apikey = null;
                    Log.Error(ex, JsonConvert.SerializeObject(request));
                    throw ex;
                }
            }
        }

        public int GetMinutesLeft()
        {
            try
            {
                using (var client = new WebClient())
                {
                    var values = new NameValueCollection();
                    values.Add("apikey", API_KEY);
                    Log.Information(ENDPOINT + "/user");
                    // A form-encoded POST that sends only the key; the reply is parsed as JSON and
                    // its minutes field is read.
                    var response = client.UploadValues(ENDPOINT + "/user", "POST", values);

                    var responsestr = Encoding.UTF8.GetString(response);
                    Log.Information(responsestr);
                    dynamic jsonobj = JsonConvert.DeserializeObject(responsestr);
                    return jsonobj.minutes;
                }
            }
            catch
            {
                // Any failure, including a reply without a usable minutes value, gives 0, so 0
                // also stands for unknown.
                return 0;
            }

        }
    }
}
