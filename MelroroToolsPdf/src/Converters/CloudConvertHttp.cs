/*
 * Sends one HTTP request with an optional JSON body and an optional bearer token, and returns the
 * whole reply body as bytes. Web errors are turned into the library's own exceptions, with
 * requestData attached so a caller can tell which file failed.
 */
using Melroro.Tools.Pdf.Exceptions;
using System.IO;
using System.Net;
using System.Text;

namespace Melroro.Tools.Pdf.Converters
{
    /// <summary>
    /// One CloudConvert HTTP call (five minutes' timeout). 402 becomes
    /// CloudConvertMinutesUsedUpException, any other failure CloudConvertFailedException.
    /// </summary>
    internal static class CloudConvertHttp
    {
        public static byte[] Send(string method, string url, string json, string bearerToken, string requestData)
        {
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = method;
            // 300000 ms is five minutes, set both for the whole request and for each read or
            // write.
            request.Timeout = request.ReadWriteTimeout = 300000;
            if (bearerToken != null)
                request.Headers[HttpRequestHeader.Authorization] = "Bearer " + bearerToken;
            try
            {
                // A null json sends no body and no content type, as in the GET calls.
                if (json != null)
                {
                    request.ContentType = "application/json";
                    var body = Encoding.UTF8.GetBytes(json);
                    using (var stream = request.GetRequestStream())
                        stream.Write(body, 0, body.Length);
                }
                // The reply is copied in full into memory before it is returned.
                using (var response = request.GetResponse())
                using (var result = new MemoryStream())
                {
                    response.GetResponseStream().CopyTo(result);
                    return result.ToArray();
                }
            }
            catch (WebException ex)
            {
                // A failure with no HTTP reply, such as a timeout, leaves response null, so only
                // ex.Message is used.
                var response = ex.Response as HttpWebResponse;
                // 402 is checked before the reply is read, so this exception carries no reply
                // text.
                if (response?.StatusCode == HttpStatusCode.PaymentRequired)
                    throw new CloudConvertMinutesUsedUpException(ex.Message, ex);
                // For other failures, the server's error body is appended to the message when
                // there is one.
                var reply = "";
                using (var stream = response?.GetResponseStream())
                    if (stream != null)
                        reply = new StreamReader(stream).ReadToEnd();
                throw new CloudConvertFailedException($"CloudConvert request failed: {ex.Message} {reply}", requestData, ex);
            }
        }
    }
}
