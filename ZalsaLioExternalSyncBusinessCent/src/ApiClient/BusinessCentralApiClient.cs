/*
 * Sends authenticated HTTP requests to a Business Central web API, turning JSON replies into typed
 * objects and non-success replies into BusinessCentralApiException. Every request method creates
 * its own HttpClient, authenticates it with the configuration's AuthenticationMethod, and disposes
 * it when done, so nothing but the configuration is shared between calls. Endpoint supplies each
 * request URI through AbsoluteUri. List hands off to Get, which follows OData next links across
 * pages. UploadAttachment first uses Post to get a write link and then PATCHes the bytes there,
 * while DownloadPdf reads a link from pdfDocument and fetches what it points to.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.SharedKernel.Oauth2;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient
{
    /// <summary>
    /// UploadAttachment posts Request first to get a write link, then sends Blob as the body of a
    /// PATCH to that link.
    /// </summary>
    public class Attachment
    {
        public byte[] Blob { get; set; }
        public AttachmentRequest Request { get; set; }
    }

    /// <summary>
    /// Every constructor puts the requested URL and the response's status code and reason phrase
    /// into the message; the variants add an inner exception or the JSON that was sent.
    /// </summary>
    [Serializable]
    public class BusinessCentralApiException : Exception
    {
        public BusinessCentralApiException(Uri url, HttpResponseMessage response, Exception ex) : base($"Error occurred when trying to reach {url.AbsoluteUri}. Response: {response.StatusCode} {response.ReasonPhrase}.", ex) { }
        public BusinessCentralApiException(Uri url, HttpResponseMessage response) : base($"Error occurred when trying to reach {url.AbsoluteUri}. Response: {response.StatusCode} {response.ReasonPhrase}.") { }
        public BusinessCentralApiException(Uri url, HttpResponseMessage response, string data) : base($"Error occurred when trying to reach {url.AbsoluteUri}. Response: {response.StatusCode} {response.ReasonPhrase}. Sent data: {data}.") { }
    }

    /// <summary>
    /// Maps an OData collection reply: Values holds the items of one page and NextLink the URL of
    /// the next page, which Get follows until it is null or empty.
    /// </summary>
    public class ListResponse<T>
    {
        [JsonProperty("value")]
        public List<T> Values { get; set; }

        [JsonProperty("@odata.nextLink")]
        public string NextLink { get; set; }
    }

    public class BusinessCentralApiClient : IBusinessCentralApiClient
    {
        /// <summary>
        /// AuthenticationMethod is read again at the start of every request method, so each call
        /// authenticates its own fresh HttpClient.
        /// </summary>
        private readonly IAuthenticationConfiguration _configuration;
        public BusinessCentralApiClient(IAuthenticationConfiguration configuration)
        {
            _configuration = configuration;
        }

        /// <summary>
        /// Returns exactly what Get returns: every item across all pages, in page order.
        /// </summary>
        public async Task<IEnumerable<TResponse>> List<TResponse>(Endpoint endpoint)
        {
            return await Get<TResponse>(endpoint);
        }

        /// <summary>
        /// Makes two requests on one authenticated client: the entity's pdfDocument resource is
        /// read as JSON to get a ReadLink, and that link is then fetched for the raw bytes.
        /// </summary>
        public async Task<byte[]> DownloadPdf(Endpoint endpoint)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                // Get a link for the pdf data
                var readUri = new Uri(endpoint.AbsoluteUri + "/pdfDocument");
                var response = await client.GetAsync(readUri);

                if (!response.IsSuccessStatusCode)
                    throw new BusinessCentralApiException(endpoint.AbsoluteUri, response);

                var link = JsonConvert.DeserializeObject<Pdf>(await response.Content.ReadAsStringAsync());

                // Get the data with the retrieved URI
                response = await client.GetAsync(link.ReadLink);

                // RequestUri is the read link actually requested, so this error names the second
                // URL rather than the endpoint.
                if (!response.IsSuccessStatusCode)
                    throw new BusinessCentralApiException(response.RequestMessage.RequestUri, response);

                return await response.Content.ReadAsByteArrayAsync();
            }
        }

        /// <summary>
        /// Uploads data to BC and returns true if succesful.
        /// </summary>
        public async Task<bool> UploadAttachment(Endpoint endpoint, Attachment attachment)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                // This will retrieve a guid for the attachment data, and throw an exception if it is not retrieved 
                var uploadAttachment = await Post<AttachmentRequest, AttachmentResponse>(endpoint, attachment.Request);

                // WriteLink must be an absolute URI string; a null or relative value makes this
                // constructor throw before anything is sent.
                var uploadUri = new Uri(uploadAttachment.WriteLink);
                var content = new ByteArrayContent(attachment.Blob);

                // Create request message with special PATCH method containing header If-Match = *
                var request = new HttpRequestMessage(new HttpMethod("PATCH"), uploadUri)
                {
                    Content = content
                };
                // If-Match * matches any current entity tag, so the PATCH is applied without
                // checking which version of the record is stored.
                request.Headers.Add("If-Match", "*");
                request.Content = content;

                // Placeholder so the catch block has a response to hand to the exception; if
                // SendAsync throws, the message shows this placeholder's status rather than a
                // server reply.
                var response = new HttpResponseMessage();
                try
                {
                    response = await client.SendAsync(request);
                }
                catch (Exception e)
                {
                    throw new BusinessCentralApiException(uploadUri, response, e);
                }

                if (!response.IsSuccessStatusCode)
                    throw new BusinessCentralApiException(uploadUri, response);

                // A non-success status has already thrown above, so this line only ever returns
                // true.
                return response.IsSuccessStatusCode;
            }
        }

        /// <summary>
        /// Collects every page of an OData list: each GET body is read as a ListResponse, its
        /// Values are appended, and the loop repeats with NextLink as the new URI until NextLink is
        /// null or empty.
        /// </summary>
        public async Task<IEnumerable<TResponse>> Get<TResponse>(Endpoint endpoint)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                var uri = endpoint.AbsoluteUri;
                var response = new HttpResponseMessage();
                var totalResults = new List<TResponse>();
                string nextLink;

                do
                {
                    try
                    {
                        response = await client.GetAsync(uri);
                    }
                    catch (Exception e)
                    {
                        throw new BusinessCentralApiException(uri, response, e);
                    }


                    if (!response.IsSuccessStatusCode)
                        throw new BusinessCentralApiException(uri, response);

                    var responseJson = await response.Content.ReadAsStringAsync();
                    var responseList = JsonConvert.DeserializeObject<ListResponse<TResponse>>(responseJson);

                    nextLink = responseList.NextLink;
                    totalResults.AddRange(responseList.Values);

                    // Example: page one returns 100 items and a nextLink, page two returns 40
                    // items and none; the loop makes two requests and returns 140 items in page
                    // order.
                    if (!string.IsNullOrEmpty(nextLink))
                        uri = new Uri(nextLink);

                } while (!string.IsNullOrEmpty(nextLink));

                return totalResults;
            }
        }

        /// <summary>
        /// Sends request as UTF-8 JSON serialized with Json.NET defaults and deserializes the reply
        /// body into TResponse; on a non-success status the exception message includes the sent
        /// JSON.
        /// </summary>
        public async Task<TResponse> Post<TRequest, TResponse>(Endpoint endpoint, TRequest request)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                var uri = endpoint.AbsoluteUri;
                var jsonRequest = JsonConvert.SerializeObject(request);
                var content = new StringContent(jsonRequest, Encoding.UTF8, "application/json");

                var response = new HttpResponseMessage();
                try
                {
                    response = await client.PostAsync(uri, content);
                }
                catch (Exception e)
                {
                    throw new BusinessCentralApiException(uri, response, e);
                }

                if (!response.IsSuccessStatusCode)
                    throw new BusinessCentralApiException(uri, response, jsonRequest);

                var responseJson = await response.Content.ReadAsStringAsync();
                return JsonConvert.DeserializeObject<TResponse>(responseJson);
            }
        }

        /// <summary>
        /// Same flow as Post but with PATCH and If-Match *, so the entity at the endpoint is
        /// updated whatever its current version; the reply body is deserialized into TResponse.
        /// </summary>
        public async Task<TResponse> Patch<TRequest, TResponse>(Endpoint endpoint, TRequest request)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                var jsonRequest = JsonConvert.SerializeObject(request);
                var content = new StringContent(jsonRequest, Encoding.UTF8, "application/json");

                // Create request message with special PATCH method containing header If-Match = *
                var uploadUri = endpoint.AbsoluteUri;
                var patchRequest = new HttpRequestMessage(new HttpMethod("PATCH"), uploadUri)
                {
                    Content = content
                };
                patchRequest.Headers.Add("If-Match", "*");
                patchRequest.Content = content;

                var response = new HttpResponseMessage();
                try
                {
                    response = await client.SendAsync(patchRequest);
                }
                catch (Exception e)
                {
                    throw new BusinessCentralApiException(endpoint.AbsoluteUri, response, e);
                }

                if (!response.IsSuccessStatusCode)
                    throw new BusinessCentralApiException(endpoint.AbsoluteUri, response, jsonRequest);

                var responseJson = await response.Content.ReadAsStringAsync();
                return JsonConvert.DeserializeObject<TResponse>(responseJson);
            }
        }
    }
}
