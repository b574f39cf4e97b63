/*
 * Wraps HTTP calls to a remote JSON API. GET requests return one deserialized object, a plain
 * array, or every page of a paged list, and POST requests send a JSON body, a multipart file
 * upload or no body. Every request opens a fresh HttpClient and passes it through
 * UsingAuthentication with the configuration's authentication method before sending. GET calls go
 * through ApiResponse and all POST variants end in the HttpContent overload of Post, so status and
 * transport failures surface as BjornLundenApiException from those two places. ListWithPaging
 * advances the Page property of the Endpoint it is given, so callers see that object changed
 * afterwards.
 */
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using System;

namespace ZalsaLio.ExternalSync.BL.ApiClient
{
    public class BjornLundenApiClient : IBjornLundenApiClient
    {
        /// <summary>
        /// Read on every request to get the authentication method; the client keeps no HttpClient
        /// or token of its own between calls.
        /// </summary>
        private readonly IAuthenticationConfiguration _configuration;
        public BjornLundenApiClient(IAuthenticationConfiguration configuration)
        {
            _configuration = configuration;
        }

        /// <summary>
        /// Requests pages until the page counter passes the server's totalPages. With Page starting
        /// at 1 and totalPages 3, it fetches pages 1, 2 and 3 and stops when Page becomes 4. With
        /// totalPages 0 it stops after the first request. If Page is null, null plus one stays
        /// null, the comparison is false and only one request is made.
        /// </summary>
        public async Task<IEnumerable<TResponse>> ListWithPaging<TResponse>(Endpoint endpoint)
        {
            var response = new HttpResponseMessage();

            var results = new List<TResponse>();

            ListResponse<TResponse> data;
            int totalPages;

            do
            {
                data = JsonConvert.DeserializeObject<ListResponse<TResponse>>(await ApiResponse(endpoint));
                // A body without a "data" array aborts the whole listing, and pages already
                // gathered are discarded.
                if (data.Values == null)
                    throw new BjornLundenApiException(endpoint.AbsoluteUri, response);
                
                totalPages = data.TotalPages;
                // Changes the caller's Endpoint; AbsoluteUri is rebuilt on each read, so the next
                // request carries the new page number.
                endpoint.Page = (endpoint.Page + 1);
                results.AddRange(data.Values);
            } while ((endpoint.Page <= totalPages));

            return results;
        }

        public async Task<TResponse> Get<TResponse>(Endpoint endpoint)
        {
            // Deserialization errors here propagate as Json.NET exceptions, not as
            // BjornLundenApiException.
            return JsonConvert.DeserializeObject<TResponse>(await ApiResponse(endpoint));
        }

        public async Task<IEnumerable<TResponse>> List<TResponse>(Endpoint endpoint)
        {
            // Expects the body to be a bare JSON array rather than the paged wrapper read by
            // ListWithPaging.
            return JsonConvert.DeserializeObject<TResponse[]>(await ApiResponse(endpoint));
        }

        /// <summary>
        /// Returns the raw body of a successful GET. Exceptions from the send itself are wrapped
        /// with the original as the inner exception, and a non-success status becomes an exception
        /// carrying status code and reason phrase. The HttpClient is disposed when the method
        /// leaves, whether or not it threw.
        /// </summary>
        private async Task<string> ApiResponse(Endpoint endpoint)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                var uri = endpoint.AbsoluteUri;
                var response = new HttpResponseMessage();
                try
                {
                    response = await client.GetAsync(uri);
                }
                catch (Exception e)
                {
                    throw new BjornLundenApiException(uri, response, e);
                }

                if (!response.IsSuccessStatusCode)
                {
                    throw new BjornLundenApiException(uri, response);
                }

                return await response.Content.ReadAsStringAsync();
            }
        }

        /// <summary>
        /// Passes null content to the HttpContent overload, so the POST carries no body.
        /// </summary>
        public async Task<TResponse> Post<TResponse>(string url)
        {
            return await Post<TResponse>(url, null);
        }
        
        /// <summary>
        /// Serializes the request with Json.NET into a UTF-8 application/json body; a null request
        /// becomes the JSON text null.
        /// </summary>
        public async Task<TResponse> Post<TRequest, TResponse>(string url, TRequest request)
        {
            var httpContent = new StringContent(JsonConvert.SerializeObject(request),
                    Encoding.UTF8,
                    "application/json");

            return await Post<TResponse>(url, httpContent);
        }

        /// <summary>
        /// Sends the bytes as one multipart form part named "file" that carries fileName, with an
        /// octet-stream content type.
        /// </summary>
        public async Task<TResponse> Upload<TResponse>(string url, byte[] bytes, string fileName)
        {
            var content = new MultipartFormDataContent();
            var fileContent = new StreamContent(new System.IO.MemoryStream(bytes));
            fileContent.Headers.Add("Content-Type", "application/octet-stream");
            fileContent.Headers.Add("Content-Disposition", $"form-data; name=\"file\"; filename=\"{fileName}\"");
            content.Add(fileContent, "file", fileName);
            return await Post<TResponse>(url, content);
        }

        /// <summary>
        /// Reads the body before checking the status, so an error response's text goes into the
        /// exception message. The catch wraps every exception, including that one and any
        /// deserialization error. Callers therefore get a BjornLundenApiException whose message
        /// names only the URL, and the status and response details sit on its InnerException.
        /// </summary>
        public async Task<TResponse> Post<TResponse>(string url, HttpContent content)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                try
                {
                    var response = await client.PostAsync(url, content);
                    var responseContent = await response.Content.ReadAsStringAsync();
                    if (!response.IsSuccessStatusCode)
                        throw new BjornLundenApiException(url, response, "", responseContent);

                    return JsonConvert.DeserializeObject<TResponse>(responseContent);
                }
                catch(Exception ex)
                {
                    throw new BjornLundenApiException(url, ex);
                }                
            }
        }

    }
}
