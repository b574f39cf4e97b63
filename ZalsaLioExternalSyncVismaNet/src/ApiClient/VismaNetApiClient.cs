/*
 * Sends JSON and multipart requests to the remote API and turns failures into
 * VismaNetApiException. Each request goes through a new HttpClient prepared by UsingAuthentication
 * with the configured method, given a ten-minute timeout and disposed afterwards. URIs come from
 * Endpoint.AbsoluteUri, and List also advances the endpoint's PageNumber to walk through pages.
 * Post and PutAndGetLocation return the created resource's location relative to the endpoint,
 * while PostAction reports a failed status as false instead of throwing.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using ZalsaLio.Core.SharedKernel.Oauth2;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using System.Text;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient
{
    public class VismaNetApiClient : IVismaNetApiClient
    {
        /// <summary>
        /// Supplies the authentication method handed to UsingAuthentication for every new client.
        /// </summary>
        private readonly IAuthenticationConfiguration _configuration;
        /// <summary>
        /// A request running past ten minutes makes HttpClient throw; Get and List wrap that in
        /// VismaNetApiException.
        /// </summary>
        private readonly TimeSpan DEFAULT_TIMEOUT = TimeSpan.FromMinutes(10);

        public VismaNetApiClient(IAuthenticationConfiguration configuration)
        {
            _configuration = configuration;
        }

        /// <summary>
        /// Sends one GET and deserializes the whole body as TResponse; a non-success status throws
        /// without reading the body.
        /// </summary>
        public async Task<TResponse> Get<TResponse>(Endpoint endpoint)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                client.Timeout = DEFAULT_TIMEOUT;
                var url = endpoint.AbsoluteUri;
                // Starts as an empty message so that, when GetAsync itself throws, the exception
                // built in the catch block still has a response object to describe.
                var response = new HttpResponseMessage();
                try
                {
                    response = await client.GetAsync(url);
                }
                catch (Exception e)
                {
                    // Transport errors and timeouts are kept as the inner exception.
                    throw new VismaNetApiException(url, response, e);
                }

                if (!response.IsSuccessStatusCode)
                {
                    throw new VismaNetApiException(url, response);
                }

                return JsonConvert.DeserializeObject<TResponse>(await response.Content.ReadAsStringAsync());
            }
        }

        /// <summary>
        /// Collects items across pages. For TResponse types implementing IHasMetadata it starts at
        /// page 1 and increments PageNumber on the caller's endpoint, leaving it at the last page
        /// fetched; for other types exactly one request is made.
        /// </summary>
        public async Task<IEnumerable<TResponse>> List<TResponse>(Endpoint endpoint)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                client.Timeout = DEFAULT_TIMEOUT;

                var response = new HttpResponseMessage();
                var totalResults = new List<TResponse>();
                int? totalCount = null;

                if (typeof(IHasMetadata).IsAssignableFrom(typeof(TResponse)))
                {
                    // PageNumber is only supported if IHasMetadata is used since page information is stored and returned in the metadata
                    endpoint.PageNumber = 1;
                }

                while (true)
                {
                    var url = endpoint.AbsoluteUri;

                    try
                    {
                        response = await client.GetAsync(url);
                    }
                    catch (Exception e)
                    {
                        throw new VismaNetApiException(url, response, e);
                    }

                    // The body is read before the status check so that a failing page's text goes
                    // into the exception message.
                    var responseBody = await response.Content.ReadAsStringAsync();
                    if (!response.IsSuccessStatusCode)
                    {
                        throw new VismaNetApiException(url, response, responseBody);
                    }

                    // Each page must be a JSON array; its items are appended in page order.
                    var result = JsonConvert.DeserializeObject<List<TResponse>>(responseBody);

                    totalResults.AddRange(result);

                    if (HasListedAllResults()) break;

                    // For types without metadata PageNumber stays null here, but the check above
                    // has already ended the loop after the first page.
                    endpoint.PageNumber += 1;

                    // Here the result is used to determine if there are more to fetch
                    bool HasListedAllResults()
                    {
                        // An empty page gives null from FirstOrDefault, which is not IHasMetadata,
                        // so an empty page also ends the loop.
                        var containsMetadata = result.FirstOrDefault() is IHasMetadata;
                        if (!containsMetadata) return true;

                        // TotalCount is taken once, from the first item of the first page; later
                        // pages' metadata is not read.
                        if (!totalCount.HasValue)
                        {
                            totalCount = ((IHasMetadata)result.FirstOrDefault()).Metadata.TotalCount;
                        }

                        // With TotalCount 250 and 100 items per page, the running counts are 100,
                        // 200 and 250, so the loop stops after page 3.
                        return totalCount == totalResults.Count;
                    }
                }

                return totalResults;
            }
        }

        /// <summary>
        /// Posts the request as JSON and returns the Location header relative to the endpoint, or
        /// an empty string when the response has no Location.
        /// </summary>
        public async Task<string> Post<TRequest>(Endpoint endpoint, TRequest request)
        {
            var resourceUri = (await PostRequest(endpoint, request)).Headers.Location?.ToString();

            if (resourceUri == null) return string.Empty;

            // Only the length of the endpoint URI text is used: for endpoint
            // {base}/v2/customerinvoice and Location {base}/v2/customerinvoice/123 this gives
            // /123, trimmed to 123 below.
            var resourceLocation = resourceUri.Substring(endpoint.AbsoluteUri.ToString().Length);
            if (resourceLocation.StartsWith("/")) resourceLocation = resourceLocation.Substring(1);

            return resourceLocation;
        }

        /// <summary>
        /// Failures throw inside PostRequest, so only a success body is deserialized as TResponse.
        /// </summary>
        public async Task<TResponse> Post<TRequest, TResponse>(Endpoint endpoint, TRequest request) =>
            JsonConvert.DeserializeObject<TResponse>(
                await (await PostRequest(endpoint, request)).Content.ReadAsStringAsync());

        /// <summary>
        /// Sends a POST with no body and returns whether the status was a success; exceptions from
        /// PostAsync itself still propagate.
        /// </summary>
        public async Task<bool> PostAction(Endpoint endpoint)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                client.Timeout = DEFAULT_TIMEOUT;

                var url = endpoint.AbsoluteUri;
                var response = await client.PostAsync(url, null);

                return response.IsSuccessStatusCode;
            }
        }

        /// <summary>
        /// Shared by both Post overloads: serializes the request with Json.NET into UTF-8 JSON and
        /// returns the response only on success.
        /// </summary>
        private async Task<HttpResponseMessage> PostRequest<TRequest>(Endpoint endpoint, TRequest request)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                client.Timeout = DEFAULT_TIMEOUT;

                var url = endpoint.AbsoluteUri;
                var jsonRequest = JsonConvert.SerializeObject(request);
                var content = new StringContent(jsonRequest, Encoding.UTF8, "application/json");
                var responseMessage = await client.PostAsync(url, content);

                if (responseMessage.IsSuccessStatusCode)
                {
                    return responseMessage;
                }
                
                // The error body is parsed for its Message field; an empty body yields null and so
                // a null message, while a body that is not JSON makes DeserializeObject throw
                // instead.
                var responseContent = JsonConvert.DeserializeObject<VismaException>(await responseMessage.Content.ReadAsStringAsync());
                // The serialized request is included so the exception shows the payload that was
                // rejected.
                throw new VismaNetApiException(url, responseMessage.StatusCode, responseContent?.Message, jsonRequest);
            }
        }

        /// <summary>
        /// Uploads attachment.Blob as a multipart part named file; a null or empty blob returns
        /// without sending anything.
        /// </summary>
        public async Task UploadAttachment(Endpoint endpoint, Attachment attachment)
        {
            if (attachment.Blob == null || attachment.Blob.Length == 0)
            {
                return;
            }

            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                client.Timeout = DEFAULT_TIMEOUT;

                var requestContent = new MultipartFormDataContent();

                var blobContent = new StreamContent(new System.IO.MemoryStream(attachment.Blob));
                blobContent.Headers.Add("Content-Type", "application/octet-stream");
                blobContent.Headers.Add("Content-Disposition", $"form-data; name=\"file\"; filename=\"{attachment.FileName}\"");

                requestContent.Add(blobContent, "file", attachment.FileName);

                // For DocumentType Bill and Identification 42 the target is
                // {uri}/documentType/Bill/42/attachment.
                var url = $"{endpoint.AbsoluteUri}/documentType/{attachment.DocumentType}/{attachment.Identification}/attachment";
                var response = await client.PostAsync(url, requestContent);

                if (response.IsSuccessStatusCode)
                {
                    return;
                }

                // The exception names the endpoint URI, not the longer attachment URL that was
                // posted.
                throw new VismaNetApiException(endpoint.AbsoluteUri, response);
            }
        }

        /// <summary>
        /// The same multipart upload from raw bytes, but nothing is appended to the URI, so the
        /// endpoint itself must name the attachment resource, as the path from
        /// ExportCustomerInvoiceAttachment does.
        /// </summary>
        public async Task UploadAttachment(Endpoint endpoint, byte[] bytes, string fileName)
        {
            if (bytes == null || bytes.Length == 0)
            {
                return;
            }

            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                client.Timeout = DEFAULT_TIMEOUT;

                var requestContent = new MultipartFormDataContent();

                var blobContent = new StreamContent(new System.IO.MemoryStream(bytes));
                blobContent.Headers.Add("Content-Type", "application/octet-stream");
                blobContent.Headers.Add("Content-Disposition", $"form-data; name=\"file\"; filename=\"{fileName}\"");

                requestContent.Add(blobContent, "file", fileName);

                var url = endpoint.AbsoluteUri;
                var response = await client.PostAsync(url, requestContent);

                if (response.IsSuccessStatusCode)
                {
                    return;
                }

                throw new VismaNetApiException(endpoint.AbsoluteUri, response);
            }
        }

        /// <summary>
        /// Fetches {uri}/{Identification}/print and returns the body bytes; Identification is the
        /// only attachment field read.
        /// </summary>
        public async Task<byte[]> DownloadAttachment(Endpoint endpoint, Attachment attachment)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                client.Timeout = DEFAULT_TIMEOUT;

                var url = $"{endpoint.AbsoluteUri}/{attachment.Identification}/print";
                // ResponseHeadersRead lets the status be checked as soon as headers arrive, before
                // ReadAsByteArrayAsync reads the body.
                var response = await client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead);

                if (response.IsSuccessStatusCode)
                {
                    return await response.Content.ReadAsByteArrayAsync();
                }

                throw new VismaNetApiException(endpoint.AbsoluteUri, response);
            }
        }

        /// <summary>
        /// PUT counterpart of Post: returns the Location header relative to the endpoint URI, or an
        /// empty string when it is absent.
        /// </summary>
        public async Task<string> PutAndGetLocation<TRequest>(Endpoint endpoint, TRequest request)
        {
            var resourceUri = (await PutRequest(endpoint, request)).Headers.Location?.ToString();

            if (resourceUri == null) return string.Empty;

            var resourceLocation = resourceUri.Substring(endpoint.AbsoluteUri.ToString().Length);
            if (resourceLocation.StartsWith("/")) resourceLocation = resourceLocation.Substring(1);

            return resourceLocation;
        }

        /// <summary>
        /// Sends the PUT and disposes the response; only success, or the exception from PutRequest,
        /// matters to callers.
        /// </summary>
        public async Task Put<TRequest>(Endpoint endpoint, TRequest request)
        {
            (await PutRequest(endpoint, request)).Dispose();
        }

        /// <summary>
        /// Sends a DELETE; on failure the body text is read and placed in the exception.
        /// </summary>
        public async Task Delete(Endpoint endpoint)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                client.Timeout = DEFAULT_TIMEOUT;

                var url = endpoint.AbsoluteUri;

                using (var responseMessage = await client.DeleteAsync(url))
                {
                    if (responseMessage.IsSuccessStatusCode)
                    {
                        return;
                    }

                    var content = await responseMessage.Content.ReadAsStringAsync();
                    throw new VismaNetApiException(url, responseMessage, content);
                }
            }
        }

        /// <summary>
        /// Same as PostRequest but with PUT: a JSON body goes out, a success response is returned,
        /// and the error Message is extracted for the exception.
        /// </summary>
        private async Task<HttpResponseMessage> PutRequest<TRequest>(Endpoint endpoint, TRequest request)
        {
            using (var client = await new HttpClient().UsingAuthentication(_configuration.AuthenticationMethod))
            {
                client.Timeout = DEFAULT_TIMEOUT;

                var url = endpoint.AbsoluteUri;
                var jsonRequest = JsonConvert.SerializeObject(request);
                var content = new StringContent(jsonRequest, Encoding.UTF8, "application/json");
                var responseMessage = await client.PutAsync(url, content);

                if (responseMessage.IsSuccessStatusCode)
                {
                    return responseMessage;
                }

                var responseContent = JsonConvert.DeserializeObject<VismaException>(await responseMessage.Content.ReadAsStringAsync());
                throw new VismaNetApiException(url, responseMessage.StatusCode, responseContent?.Message, jsonRequest);
            }
        }

        /// <summary>
        /// Inside this class the name Attachment resolves to this nested type, not to
        /// Import.Attachment, because nested types are found before imported namespaces.
        /// </summary>
        public class Attachment
        {
            public byte[] Blob { get; set; }
            public string FileName { get; set; }
            public string Identification { get; set; }
            public string DocumentType { get; set; }
        }

        /// <summary>
        /// Receives only the Message field of an error body; other fields are ignored.
        /// </summary>
        class VismaException
        {
            public string Message { get; set; }
        }
    }
}
