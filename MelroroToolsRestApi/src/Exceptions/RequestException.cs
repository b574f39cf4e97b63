/*
 * Wraps a failed web call as an exception whose message names the URL and whose inner exception is
 * the original WebException. When the server sent a reply, its body is read and stored in Data
 * under "ResponseBody". HTML replies are first reduced to text.
 */
using System;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace Melroro.Tools.RestApi.Exceptions
{
    [Serializable]
    public sealed class RequestException : Exception
    {
        public RequestException(WebException ex, string url) : base($"Request failed: {url}", ex)
        {
            // Response is null when no reply arrived, for example on a refused connection; then no
            // body is stored.
            using (var stream = ex.Response?.GetResponseStream())
            {
                if (stream == null)
                {
                    return;
                }

                var responseBody = new StreamReader(stream).ReadToEnd();

                //strip html from response
                var contentType = ex.Response.Headers[HttpResponseHeader.ContentType];
                // The check is a substring match, so "text/html; charset=utf-8" counts as HTML.
                Data.Add("ResponseBody", contentType?.Contains("html") == true ? StripHtml(responseBody) : responseBody);
            }
        }

        /// <summary>
        /// First parses the input as XML and keeps only the body element. Input that is not
        /// well-formed XML falls into the catch, and tags are stripped from the raw input instead.
        /// The regex is non-greedy, so "&lt;p&gt;Hi&lt;/p&gt;" becomes "Hi".
        /// </summary>
        private string StripHtml(string input)
        {
            try
            {
                var doc = XDocument.Parse(input);
                return Regex.Replace(doc.Root?.Element("body")?.ToString() ?? doc.ToString(), "<.*?>", String.Empty);
            }
            catch
            {
                //ignore failed process
            }
            return Regex.Replace(input, "<.*?>", String.Empty);
        }
    }
}
