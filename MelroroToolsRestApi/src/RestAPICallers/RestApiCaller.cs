/*
 * Runs request objects against one base URL. Each call joins the base URL and the request's
 * endpoint, asks the request for a new WebClient, performs the HTTP verb and disposes the client.
 * Replies come back as the raw string when the target type is string, or are otherwise
 * deserialized case-insensitively with System.Text.Json. A WebException is rethrown as
 * RequestException, carrying the URL and any reply body, everywhere except DeleteData. Every
 * method is virtual, so a subclass can change one verb alone.
 */
using Melroro.Tools.RestApi.Exceptions;
using Melroro.Tools.RestApi.Extensions.WebClient;
using Melroro.Tools.RestApi.Interfaces;
using System;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.Json;

namespace Melroro.Tools.RestApi.RestAPICallers
{
    public abstract class RestApiCaller : IRestApiCaller
    {
        protected RestApiCaller(string baseUrl)
        {
            // Joined by plain concatenation with no separator added. Base "/api" with endpoint
            // "/users" gives "/api/users", but base "/api" with "users" gives "/apiusers".
            _baseUrl = baseUrl;
        }

        private readonly string _baseUrl;

        /// <summary>
        /// POSTs the request's authentication body and returns the reply as a string or as a
        /// deserialized T.
        /// </summary>
        public virtual T Authenticate<T>(IAuthenticateRequest request)
        {
            var url = _baseUrl + request.Endpoint;
            try
            {
                using (var client = request.CreateWebClient())
                {
                    var result = client.UploadString(url, "POST", request.AuthentcationData);
                    // result is always a string, so this branch runs only when T is string and
                    // returns the body unparsed. Every other T goes through the JSON deserializer.
                    if (typeof(T) == result.GetType())
                        return (T)Convert.ChangeType(result, typeof(T));

                    // Case-insensitive matching lets a reply field such as "userName" fill a
                    // property named UserName.
                    return JsonSerializer.Deserialize<T>(result,
                        new JsonSerializerOptions { PropertyNameCaseInsensitive = true });
                }
            }
            catch (WebException ex)
            {
                // The message keeps the URL, while the inner WebException and Data["ResponseBody"]
                // keep the server's reply.
                throw new RequestException(ex, url);
            }
        }

        /// <summary>
        /// GETs the endpoint, with any query parameters the request's client carries, and returns a
        /// string or a deserialized T.
        /// </summary>
        public virtual T GetData<T>(IGetRequest request)
        {
            var url = _baseUrl + request.Endpoint;
            try
            {
                using (var client = request.CreateWebClient())
                {
                    var result = client.DownloadString(_baseUrl + request.Endpoint);

                    if (typeof(T) == result.GetType())
                        return (T)Convert.ChangeType(result, typeof(T));

                    return JsonSerializer.Deserialize<T>(result,
                        new JsonSerializerOptions
                        {
                            PropertyNameCaseInsensitive = true
                        });
                }
            }
            catch (JsonException)
            {
                // Unparseable JSON, or JSON that does not fit T, returns default(T) instead of
                // throwing: null for classes, zero for numbers. Only GetData treats JsonException
                // this way.
                return default(T);
            }
            catch (WebException ex)
            {
                // A second client is built just to read its query parameters for the message.
                // Values are joined without their keys, so id=5&page=2 adds ": 5,2" after the URL.
                var queryParams = request.CreateWebClient().QueryString;
                var queryFormat = string.Join(",", queryParams.AllKeys.Select(key => queryParams[key]));
                throw new RequestException(ex, url + ": " + queryFormat);
            }
        }

        /// <summary>
        /// Sends DELETE through UploadValues with an empty form. The reply is discarded, and
        /// failures arrive as the raw WebException.
        /// </summary>
        public virtual void DeleteData(IDeleteRequest request)
        {
            var url = _baseUrl + request.Endpoint;
            using (var client = request.CreateWebClient())
            {
                client.UploadValues(url, "DELETE", new System.Collections.Specialized.NameValueCollection());
            }
        }

        /// <summary>
        /// POSTs PostData and returns a string or a deserialized T. A JsonException from a reply
        /// that does not parse propagates to the caller.
        /// </summary>
        public virtual T PostData<T>(IPostRequest request)
        {
            var url = _baseUrl + request.Endpoint;
            try
            {
                using (var client = request.CreateWebClient())
                {
                    var result = client.UploadString(url, "POST", request.PostData);

                    if (typeof(T) == result.GetType())
                        return (T)Convert.ChangeType(result, typeof(T));

                    return JsonSerializer.Deserialize<T>(result,
                        new JsonSerializerOptions
                        {
                            PropertyNameCaseInsensitive = true
                        });
                }
            }
            catch (WebException ex)
            {
                throw new RequestException(ex, url);
            }
        }

        /// <summary>
        /// Same flow as PostData, but with the PUT verb and the PutData body.
        /// </summary>
        public virtual T PutData<T>(IPutRequest request)
        {
            var url = _baseUrl + request.Endpoint;
            try
            {
                using (var client = request.CreateWebClient())
                {
                    var result = client.UploadString(url, "PUT", request.PutData);

                    if (typeof(T) == result.GetType())
                        return (T)Convert.ChangeType(result, typeof(T));

                    return JsonSerializer.Deserialize<T>(result,
                        new JsonSerializerOptions
                        {
                            PropertyNameCaseInsensitive = true
                        });
                }
            }
            catch (WebException ex)
            {
                throw new RequestException(ex, url);
            }
        }
        /// <summary>
        /// Same flow as PostData, but with the PATCH verb and the PatchData body.
        /// </summary>
        public virtual T PatchData<T>(IPatchRequest request)
        {
            var url = _baseUrl + request.Endpoint;
            try
            {
                using (var client = request.CreateWebClient())
                {
                    var result = client.UploadString(url, "PATCH", request.PatchData);

                    if (typeof(T) == result.GetType())
                        return (T)Convert.ChangeType(result, typeof(T));

                    return JsonSerializer.Deserialize<T>(result,
                        new JsonSerializerOptions
                        {
                            PropertyNameCaseInsensitive = true
                        });
                }
            }
            catch (WebException ex)
            {
                throw new RequestException(ex, url);
            }
        }
        /// <summary>
        /// PATCH overload that ignores the reply; it reports only failures, as RequestException.
        /// </summary>
        public virtual void PatchData(IPatchRequest request)
        {
            var url = _baseUrl + request.Endpoint;
            try
            {
                using (var client = request.CreateWebClient())
                {
                    client.UploadString(url, "PATCH", request.PatchData);
                }
            }
            catch (WebException ex)
            {
                throw new RequestException(ex, url);
            }
        }

        /// <summary>
        /// Multipart upload through the WebClient extension. The reply bytes are decoded as UTF-8
        /// whatever charset the server names, then returned as a string or a deserialized T.
        /// </summary>
        public virtual T UploadFiles<T>(IUploadFileRequest request)
        {
            var url = _baseUrl + request.Endpoint;
            try
            {
                using (var client = request.CreateWebClient())
                {
                    // Reading UploadData here builds the form fields from the request's data
                    // object at this moment.
                    var result = client.UploadFiles(url, request.Files, request.UploadData);

                    var content = Encoding.UTF8.GetString(result);
                    if (typeof(T) == content.GetType())
                        return (T)Convert.ChangeType(content, typeof(T));

                    return JsonSerializer.Deserialize<T>(content,
                        new JsonSerializerOptions
                        {
                            PropertyNameCaseInsensitive = true
                        });
                }
            }
            catch (WebException ex)
            {
                throw new RequestException(ex, url);
            }
        }

        /// <summary>
        /// Upload that does not read the reply: it returns true on success and throws
        /// RequestException otherwise, so it never returns false.
        /// </summary>
        public virtual bool UploadFiles(IUploadFileRequest request)
        {
            var url = _baseUrl + request.Endpoint;
            try
            {
                using (var client = request.CreateWebClient())
                {
                    client.UploadFiles(url, request.Files, request.UploadData);
                    return true;
                }
            }
            catch (WebException ex)
            {
                throw new RequestException(ex, url);
            }
        }

        /// <summary>
        /// Returns the raw reply bytes for the endpoint, plus any query parameters set on the
        /// request's client.
        /// </summary>
        public virtual byte[] DownloadFile(IDownloadFileRequest request)
        {
            var url = _baseUrl + request.Endpoint;
            try
            {
                using (var client = request.CreateWebClient())
                {
                    return client.DownloadData(_baseUrl + request.Endpoint);
                }
            }
            catch (WebException ex)
            {
                throw new RequestException(ex, url);
            }
        }
    }
}
