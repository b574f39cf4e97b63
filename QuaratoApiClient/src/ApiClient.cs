/*
 * Wraps a remote REST API in a fluent request builder with uniform result objects.
 * QuaratoApiClient holds a caller-supplied HttpClient and a precomputed Basic Authorization
 * header, and hands out one ApiRequest per call. Route classes chain query parameters, headers and
 * a JSON or multipart body onto that request, then end with Send, ToJson, ToJsonOrNull or ToBytes.
 * Each of these four terminal methods catches every exception and returns an ApiResponse or
 * ApiResponse<T> holding the success flag, status code, error text and any exception. Throw,
 * ThrowIfError and ResultOrThrow, including awaitable extension forms, turn a failed result back
 * into an ApiException.
 */
using System;
using System.Net;
using System.Text;
using System.Net.Http;
using System.Globalization;
using System.Threading.Tasks;
using System.Collections.Generic;
using Newtonsoft.Json;
using Quarato.ApiClient.Interfaces;
using Quarato.ApiClient.Routes;

namespace Quarato.ApiClient
{
    /// <summary>
    /// Exception raised from a failed ApiResponse; carries the HTTP status when a response was
    /// received.
    /// </summary>
    public class ApiException : Exception
    {
        /// <summary>
        /// Null when the failure came from a caught exception rather than an HTTP response, since
        /// OnException never sets a status.
        /// </summary>
        public readonly HttpStatusCode? StatusCode;

        public ApiException(HttpStatusCode? statusCode, string message, Exception innerException)
            : base(message, innerException)
        {
            StatusCode = statusCode;
        }
    }

    /// <summary>
    /// Single request under construction: each builder call mutates this instance and returns it,
    /// and the terminal methods build a fresh HttpRequestMessage from the accumulated state.
    /// </summary>
    internal sealed class ApiRequest
    {
        // Example: 2005-08-09T18:31:42
        private const string DefaultDateTimeQueryParamformat = "yyyy-MM-ddTHH:mm:ss";

        private QuaratoApiClient _apiClient;
        private readonly HttpClient _httpClient;
        private readonly HttpMethod _requestMethod;
        private readonly string _requestUri;
        /// <summary>
        /// Kept as a list, so the same header name can be added more than once; headers are applied
        /// in insertion order, and the client's Authorization header is always first.
        /// </summary>
        private readonly List<KeyValuePair<string, string>> _requestHeaders = new List<KeyValuePair<string, string>>();
        /// <summary>
        /// Set at most once; WithContent throws on a second assignment.
        /// </summary>
        private HttpContent _requestContent;
        /// <summary>
        /// Created lazily on the first non-null parameter, so it stays null when no parameters were
        /// added and no '?' is appended.
        /// </summary>
        private Dictionary<string, string> _queryParams;

        internal ApiRequest(QuaratoApiClient apiClient, HttpClient httpClient, HttpMethod method, string uri)
        {
            _apiClient = apiClient;
            _httpClient = httpClient;
            _requestMethod = method;
            _requestUri = uri;
        }

        /// <summary>
        /// Returns the same instance so calls can be chained.
        /// </summary>
        public ApiRequest Header(KeyValuePair<string, string> pair)
        {
            _requestHeaders.Add(pair);
            return this;
        }

        public ApiRequest Header(string name, string value)
        {
            return Header(new KeyValuePair<string, string>(name, value));
        }

        /// <summary>
        /// Accepts only string, int, long and DateTime; any other type throws
        /// InvalidOperationException. A boxed int? or DateTime? arrives here as a plain int or
        /// DateTime, so nullable arguments work. Strings are URL-encoded, so "a b" becomes "a+b".
        /// Dates use the invariant culture and the fixed pattern, so the result does not depend on
        /// the machine locale.
        /// </summary>
        private string FormatQueryParamValue(object value)
        {
            if (value == null)
                return "null";

            switch (value)
            {
                case string v:
                    return System.Web.HttpUtility.UrlEncode(v);
                case int v:
                    return v.ToString();
                case long v:
                    return v.ToString();
                case DateTime v:
                    return v.ToString(DefaultDateTimeQueryParamformat, CultureInfo.InvariantCulture);
            }

            throw new InvalidOperationException($"Couldn't format type '{value.GetType().Name}'");
        }

        /// <summary>
        /// Adds one query parameter. Throws if the URI already has a query string or if the name is
        /// already present. A null value is silently skipped.
        /// </summary>
        public ApiRequest QueryParam(string name, object value)
        {
            // Parameters are always appended after a fresh '?', so a URI that already contains one
            // is rejected rather than merged.
            if (_requestUri.IndexOf('?') >= 0)
                throw new InvalidOperationException("URI already contains query parameters.");

            // The duplicate check runs before the null check, but null values are never stored, so
            // a name first passed with null can still be set later.
            if (_queryParams != null && _queryParams.ContainsKey(name))
                throw new InvalidOperationException($"Query parameter '{name}' was already set.");

            // Lets callers pass optional filters directly; an absent value adds nothing to the
            // URI.
            if (value == null)
                return this;

            // Formatting happens here, so an unsupported type throws while the request is being
            // built, outside the try blocks of the terminal methods.
            var stringValue = FormatQueryParamValue(value);
            if (_queryParams == null)
                _queryParams = new Dictionary<string, string>();
            // The name is encoded here; the value was already encoded by FormatQueryParamValue.
            _queryParams.Add(System.Web.HttpUtility.UrlEncode(name), stringValue);
            return this;
        }

        /// <summary>
        /// Joins the stored pairs with '&amp;' in the dictionary's enumeration order, for example
        /// {"date.from": "2005-08-09T18:31:42", "id.from": "7"} gives
        /// "date.from=2005-08-09T18:31:42&amp;id.from=7". Returns null when no parameter was
        /// stored.
        /// </summary>
        private string FormatQueryParams()
        {
            if (_queryParams == null)
                return null;

            var builder = new StringBuilder();
            foreach (var pair in _queryParams)
            {
                if (builder.Length > 0)
                    builder.Append('&');

                builder.Append(pair.Key);
                builder.Append('=');
                builder.Append(pair.Value);
            }

            return builder.ToString();
        }

        /// <summary>
        /// Throws InvalidOperationException if a body was already set, so WithJson and WithContent
        /// cannot both be used on one request.
        /// </summary>
        public ApiRequest WithContent(HttpContent content)
        {
            if (_requestContent != null)
                throw new InvalidOperationException("HTTP request content was already set.");

            _requestContent = content;
            return this;
        }

        /// <summary>
        /// Serializes with the owning client's shared settings, so null properties are omitted and
        /// dates use the client's fixed format.
        /// </summary>
        public ApiRequest WithJson<T>(T value)
        {
            var content = new StringContent(_apiClient.ToJson(value), Encoding.UTF8, "application/json");
            return WithContent(content);
        }

        /// <summary>
        /// Builds the error text for a non-success response. For 400 the raw response body is used
        /// when it is not blank. Otherwise the reason phrase is used, or the status enum name when
        /// that phrase is empty; for example, a 404 with no reason phrase gives "NotFound".
        /// </summary>
        private async Task<string> GetErrorMessage(HttpResponseMessage response)
        {
            if (response.StatusCode == HttpStatusCode.BadRequest)
            {
                var errorDetails = await response.Content.ReadAsStringAsync();
                if (!string.IsNullOrWhiteSpace(errorDetails))
                    return errorDetails;
            }
            return string.IsNullOrEmpty(response.ReasonPhrase) ? response.StatusCode.ToString() : response.ReasonPhrase;
        }

        /// <summary>
        /// Called once per send. The URI stays relative, so the HttpClient must have a BaseAddress;
        /// for example, "cabinets/A1" with one parameter becomes "cabinets/A1?ifupdatedsince=...".
        /// </summary>
        private HttpRequestMessage CreateRequestMessage()
        {
            var queryParams = FormatQueryParams();
            var uri = queryParams == null ? _requestUri : _requestUri + "?" + queryParams;
            var request = new HttpRequestMessage(_requestMethod, uri);

            foreach (var pair in _requestHeaders)
            {
                request.Headers.Add(pair.Key, pair.Value);
            }

            if (_requestContent != null)
            {
                request.Content = _requestContent;
            }

            return request;
        }

        private async Task<HttpResponseMessage> GetHttpResponse()
        {
            // ResponseHeadersRead returns as soon as the headers arrive, so the body must be read
            // before the caller disposes the response.
            return await _httpClient.SendAsync(CreateRequestMessage(), HttpCompletionOption.ResponseHeadersRead);
        }

        /// <summary>
        /// Sends the request and returns a result of success or failure.
        /// </summary>
        public async Task<ApiResponse> Send()
        {
            // Reports success for any 2xx status without reading the body; only failures read it,
            // through GetErrorMessage.
            try
            {
                // The response is disposed only after the error message has been read from it.
                using (var response = await GetHttpResponse())
                {
                    if (response.IsSuccessStatusCode)
                        return ApiResponse.OnSuccess(response.StatusCode);

                    var statusCode = response.StatusCode;
                    var errorMessage = await GetErrorMessage(response);
                    return ApiResponse.OnError(statusCode, errorMessage);
                }
            }
            catch (Exception ex)
            {
                // Any exception, including transport failures or a missing BaseAddress, becomes a
                // failed response with null StatusCode and the exception attached.
                return ApiResponse.OnException(ex);
            }
        }

        /// <summary>
        /// Returns null both when there is no content and when the body is empty or whitespace.
        /// Callers use this null to tell an empty success apart from a deserialized value.
        /// </summary>
        private async Task<T> ReadJsonContent<T>(HttpContent content)
            where T : class
        {
            if (content == null)
                return null;

            var json = await content.ReadAsStringAsync().ConfigureAwait(false);
            if (string.IsNullOrWhiteSpace(json))
                return null;

            // A JSON parse error thrown here propagates to the caller's catch block and becomes an
            // OnException result.
            return _apiClient.FromJson<T>(json);
        }

        /// <summary>
        /// Requires a non-empty JSON body on success. A 2xx response with no usable body is
        /// reported as a failure.
        /// </summary>
        public async Task<ApiResponse<T>> ToJson<T>()
            where T : class
        {
            try
            {
                using (var response = await GetHttpResponse())
                {
                    if (response.IsSuccessStatusCode)
                    {
                        var content = await ReadJsonContent<T>(response.Content).ConfigureAwait(false);
                        // For example, a 204 with an empty body yields Success false, StatusCode
                        // 204 and the message "Response content is empty".
                        return content != null
                            ? ApiResponse<T>.OnSuccess(response.StatusCode, content)
                            : ApiResponse<T>.OnError(response.StatusCode, "Response content is empty");
                    }

                    var statusCode = response.StatusCode;
                    var errorMessage = await GetErrorMessage(response);
                    return ApiResponse<T>.OnError(statusCode, errorMessage);
                }
            }
            catch (Exception ex)
            {
                return ApiResponse<T>.OnException(ex);
            }
        }

        /// <summary>
        /// Same as ToJson, except that a 2xx response with an empty body succeeds with a null
        /// Result instead of failing.
        /// </summary>
        public async Task<ApiResponse<T>> ToJsonOrNull<T>()
            where T : class
        {
            try
            {
                using (var response = await GetHttpResponse())
                {
                    if (response.IsSuccessStatusCode)
                    {
                        var statusCode = response.StatusCode;
                        var content = await ReadJsonContent<T>(response.Content);
                        return ApiResponse<T>.OnSuccess(statusCode, content);
                    }

                    var errorStatusCode = response.StatusCode;
                    var errorMessage = await GetErrorMessage(response);
                    return ApiResponse<T>.OnError(errorStatusCode, errorMessage);
                }
            }
            catch (Exception ex)
            {
                return ApiResponse<T>.OnException(ex);
            }
        }

        /// <summary>
        /// Returns bytes content 
        /// </summary>
        public async Task<ApiResponse<byte[]>> ToBytes()
        {
            try
            {
                using (var response = await GetHttpResponse())
                {
                    if (response.IsSuccessStatusCode)
                    {
                        // The body bytes are returned as-is; unlike ToJson, no emptiness check is
                        // applied.
                        byte[] bytes = await response.Content.ReadAsByteArrayAsync().ConfigureAwait(false);
                        return ApiResponse<byte[]>.OnSuccess(response.StatusCode, bytes);
                    }

                    var statusCode = response.StatusCode;
                    var errorMessage = await GetErrorMessage(response);
                    return ApiResponse<byte[]>.OnError(statusCode, errorMessage);
                }
            }
            catch (Exception ex)
            {
                return ApiResponse<byte[]>.OnException(ex);
            }
        }
    }

    /// <summary>
    /// Result of an API call, reported as a value instead of by throwing. Properties have protected
    /// setters, so instances come only from the static factories here or in ApiResponse&lt;T&gt;.
    /// </summary>
    public class ApiResponse
    {
        public bool Success { get; protected set; }
        public HttpStatusCode? StatusCode { get; protected set; }
        public string ErrorMessage { get; protected set; }
        public Exception InnerException { get; protected set; }

        /// <summary>
        /// The named helpers below (OK, NoContent, NotFound, BadRequest, Unauthorized, Forbidden)
        /// only fix the status code and a default message, then delegate to OnSuccess or OnError.
        /// </summary>
        public static ApiResponse OnSuccess(HttpStatusCode statusCode)
        {
            return new ApiResponse { Success = true, StatusCode = statusCode };
        }

        public static ApiResponse OK()
        {
            return OnSuccess(HttpStatusCode.OK);
        }

        public static ApiResponse NoContent()
        {
            return OnSuccess(HttpStatusCode.NoContent);
        }

        public static ApiResponse OnError(HttpStatusCode statusCode, string errorMessage)
        {
            return new ApiResponse { Success = false, StatusCode = statusCode, ErrorMessage = errorMessage };
        }

        public static ApiResponse NotFound(string errorMessage="Not Found")
        {
            return OnError(HttpStatusCode.NotFound, errorMessage);
        }

        public static ApiResponse BadRequest(string errorMessage="Bad Request")
        {
            return OnError(HttpStatusCode.BadRequest, errorMessage);
        }

        public static ApiResponse Unauthorized(string errorMessage="Unauthorized")
        {
            return OnError(HttpStatusCode.Unauthorized, errorMessage);
        }

        public static ApiResponse Forbidden(string errorMessage="Forbidden")
        {
            return OnError(HttpStatusCode.Forbidden, errorMessage);
        }

        /// <summary>
        /// Uses the exception's message as ErrorMessage and leaves StatusCode null, which separates
        /// transport or parsing failures from HTTP errors.
        /// </summary>
        public static ApiResponse OnException(Exception ex)
        {
            return new ApiResponse { Success = false, ErrorMessage = ex.Message, InnerException = ex };
        }

        /// <summary>
        /// False for exception results, because their StatusCode is null.
        /// </summary>
        public bool IsNotFound
        {
            get { return StatusCode == HttpStatusCode.NotFound; }
        }

        /// <summary>
        /// Copies status, message and inner exception, so an exception result rethrows with its
        /// original exception attached.
        /// </summary>
        public ApiException CreateException()
        {
            return new ApiException(StatusCode, ErrorMessage, InnerException);
        }

        public void Throw()
        {
            throw CreateException();
        }

        /// <summary>
        /// Does nothing on success; otherwise throws the ApiException built by CreateException.
        /// </summary>
        public void ThrowIfError()
        {
            if (!Success)
                Throw();
        }
    }

    /// <summary>
    /// Adds a typed Result. The factories hide the base ones with 'new', so calling
    /// ApiResponse&lt;T&gt;.OnError and similar returns the typed subclass.
    /// </summary>
    public class ApiResponse<T> : ApiResponse
        where T : class
    {
        public T Result { get; protected set; }

        public static new ApiResponse<T> OnSuccess(HttpStatusCode statusCode, T result)
        {
            return new ApiResponse<T> { Success = true, StatusCode = statusCode, Result = result };
        }

        public static new ApiResponse<T> OK(T result)
        {
            return OnSuccess(HttpStatusCode.OK, result);
        }

        /// <summary>
        /// A typed success with a null Result.
        /// </summary>
        public static new ApiResponse<T> NoContent()
        {
            return OnSuccess(HttpStatusCode.NoContent, null);
        }

        public static new ApiResponse<T> OnError(HttpStatusCode statusCode, string errorMessage)
        {
            return new ApiResponse<T> { Success = false, StatusCode = statusCode, ErrorMessage = errorMessage };
        }

        public static new ApiResponse<T> NotFound(string errorMessage="Not Found")
        {
            return OnError(HttpStatusCode.NotFound, errorMessage);
        }

        public static new ApiResponse<T> BadRequest(string errorMessage="Bad Request")
        {
            return OnError(HttpStatusCode.BadRequest, errorMessage);
        }

        public static new ApiResponse<T> Unauthorized(string errorMessage="Unauthorized")
        {
            return OnError(HttpStatusCode.Unauthorized, errorMessage);
        }

        public static new ApiResponse<T> Forbidden(string errorMessage="Forbidden")
        {
            return OnError(HttpStatusCode.Forbidden, errorMessage);
        }

        public static new ApiResponse<T> OnException(Exception ex)
        {
            return new ApiResponse<T> { Success = false, ErrorMessage = ex.Message, InnerException = ex };
        }

        /// <summary>
        /// Throws on failure; otherwise returns Result, which can still be null after ToJsonOrNull
        /// or NoContent.
        /// </summary>
        public T ResultOrThrow()
        {
            ThrowIfError();
            return Result;
        }
    }

    /// <summary>
    /// Lets callers write await route.Get(...).ResultOrThrow() without first awaiting into a
    /// variable.
    /// </summary>
    public static class Extensions
    {
        public static async Task ThrowIfError(this Task<ApiResponse> task)
        {
            var result = await task.ConfigureAwait(false);
            result.ThrowIfError();
        }

        public static async Task<T> ResultOrThrow<T>(this Task<ApiResponse<T>> task)
            where T : class
        {
            var result = await task.ConfigureAwait(false);
            return result.ResultOrThrow();
        }
    }

    /// <summary>
    /// Base for the versioned clients. It owns the shared HttpClient, which is supplied by the
    /// caller and not disposed here, plus the auth header and the JSON conversion used by every
    /// request.
    /// </summary>
    public abstract class QuaratoApiClient
    {
        private readonly HttpClient _httpClient;

        private readonly KeyValuePair<string, string> _authenticationHeader;

        /// <summary>
        /// Static, so all client instances share it. It applies to serialization only, because
        /// FromJson uses the library defaults.
        /// </summary>
        private static JsonSerializerSettings _jsonSerializerSettings = new JsonSerializerSettings()
        {
            NullValueHandling = NullValueHandling.Ignore,
            DateFormatString = "yyyy-MM-ddTHH:mm:ss"
        };

        /// <summary>
        /// Credentials are encoded once here; later requests reuse the stored header.
        /// </summary>
        public QuaratoApiClient(string username, string password, HttpClient httpClient)
        {
            _httpClient = httpClient;
            _authenticationHeader = BuildBasicAuthenticationHeader(username, password);
        }

        /// <summary>
        /// Base64-encodes the UTF-8 bytes of "username:password"; for example, "a" and "b" give
        /// "a:b" and then "BASIC YTpi".
        /// </summary>
        private KeyValuePair<string, string> BuildBasicAuthenticationHeader(string username, string password)
        {
            var credentials = Encoding.UTF8.GetBytes(username + ":" + password);
            var headerValue = "BASIC " + Convert.ToBase64String(credentials);
            return new KeyValuePair<string, string>("Authorization", headerValue);
        }

        internal string ToJson(object value)
        {
            return JsonConvert.SerializeObject(value, _jsonSerializerSettings);
        }

        internal T FromJson<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json);
        }

        /// <summary>
        /// Every request starts with the Authorization header already attached.
        /// </summary>
        private ApiRequest CreateRequest(HttpMethod method, string uri)
        {
            return new ApiRequest(this, _httpClient, method, uri).Header(_authenticationHeader);
        }

        internal ApiRequest Get(string uri) => CreateRequest(HttpMethod.Get, uri);

        internal ApiRequest Post(string uri) => CreateRequest(HttpMethod.Post, uri);

        internal ApiRequest Put(string uri) => CreateRequest(HttpMethod.Put, uri);

        internal ApiRequest Delete(string uri) => CreateRequest(HttpMethod.Delete, uri);
    }

    /// <summary>
    /// Version-1 facade. Each route is created once with this client and is stateless apart from
    /// that reference.
    /// </summary>
    public class QuaratoApiClientV1 : QuaratoApiClient, IQuaratoApiClientV1
    {
        private readonly V1CabinetsRoute _cabinets;
        private readonly V1KeysRoute _keys;
        private readonly V1UsersRoute _users;
        private readonly V1LogsRoute _logs;

        public QuaratoApiClientV1(string username, string password, HttpClient httpClient)
            : base(username, password, httpClient)
        {
            _cabinets = new V1CabinetsRoute(this);
            _keys = new V1KeysRoute(this);
            _users = new V1UsersRoute(this);
            _logs = new V1LogsRoute(this);
        }

        public IV1CabinetsRoute Cabinets => _cabinets;

        public IV1KeysRoute Keys => _keys;

        public IV1UsersRoute Users => _users;

        public IV1LogsRoute Logs => _logs;
    }

    /// <summary>
    /// Version-2 facade. Same layout as version 1, with separate access and cabinet-file routes,
    /// and every path prefixed with "v2/".
    /// </summary>
    public class QuaratoApiClientV2 : QuaratoApiClient, IQuaratoApiClientV2
    {
        private readonly V2CabinetsRoute _cabinets;
        private readonly V2KeysRoute _keys;
        private readonly V2UsersRoute _users;
        private readonly V2AccessesRoute _accesses;
        private readonly V2LogsRoute _logs;
        private readonly V2CabinetFilesRoute _cabinetFiles;

        public QuaratoApiClientV2(string username, string password, HttpClient httpClient)
            : base(username, password, httpClient)
        {
            _cabinets = new V2CabinetsRoute(this);
            _keys = new V2KeysRoute(this);
            _users = new V2UsersRoute(this);
            _accesses = new V2AccessesRoute(this);
            _logs = new V2LogsRoute(this);
            _cabinetFiles = new V2CabinetFilesRoute(this);
        }

        public IV2CabinetsRoute Cabinets => _cabinets;

        public IV2KeysRoute Keys => _keys;

        public IV2UsersRoute Users => _users;

        public IV2AccessesRoute Accesses => _accesses;

        public IV2LogsRoute Logs => _logs;

        public IV2CabinetFilesRoute CabinetFiles => _cabinetFiles;
    }
}
