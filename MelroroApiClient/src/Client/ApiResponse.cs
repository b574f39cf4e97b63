/*
 * Wraps the outcome of one API call: either the raw success body, which is parsed to TResponse
 * only on demand, or a status and a message. Callers either call TryGetValue directly or call
 * ThrowIfFailed. ThrowIfFailed raises ValbeTraException on a failure and otherwise returns an
 * ApiResponseChecked whose Result parses the body.
 */
using System.Net;
using Newtonsoft.Json;

namespace Melroro.ApiClient.Client
{
    public class ValbeTraExceptionResponse
    {
        public string StackTrace { get; set; }
        public object[] InnerException { get; set; }
        public int StatusCode { get; set; }
        public string Message { get; set; }
    }

    public class ApiResponseChecked<TResponse>
    {
        private readonly ApiResponse<TResponse> _apiResponse;

        public ApiResponseChecked(ApiResponse<TResponse> apiResponse)
        {
            _apiResponse = apiResponse;
        }

        /// <summary>
        /// Parses the body again on every read and yields default when the body is empty or does
        /// not parse.
        /// </summary>
        public TResponse Result
        {
            get
            {
                if (_apiResponse.TryGetValue(out var response))
                    return response;

                return default(TResponse);
            }
        }
    }

    public class ApiError
    {
        public HttpStatusCode? StatusCode { get; set; }
        public string Message { get; set; }
    }

    public class ApiResponse<TResponse>
    {
        private readonly string _response;
        private readonly ApiError _error;

        /// <summary>
        /// Success leaves the error null and Fail leaves the body null; HasError and TryGetValue
        /// rely on this split.
        /// </summary>
        private ApiResponse(string response, ApiError error)
        {
            _response = response;
            _error = error;
        }

        public static ApiResponse<TResponse> Success(string response)
        {
            return new ApiResponse<TResponse>(response, null);
        }

        public static ApiResponse<TResponse> Fail(HttpStatusCode? status, string message)
        {
            var error = new ApiError
                {
                    StatusCode = status,
                    Message = message
                };

            return new ApiResponse<TResponse>(null, error);
        }

        public string Response => _response;

        public HttpStatusCode? StatusCode =>
            _error?.StatusCode;

        /// <summary>
        /// A missing or empty body gives false. Otherwise the result is whether deserialization
        /// produced a non-null value. Parse exceptions are swallowed, so an unparseable body leaves
        /// value at its default.
        /// </summary>
        public bool TryGetValue(out TResponse value)
        {
            value = default(TResponse);

            if (string.IsNullOrEmpty(_response))
                return false;

            try
            {
                value = JsonConvert.DeserializeObject<TResponse>(_response);
            }
            catch
            {
                // ignored
            }

            return value != null;
        }

        private bool HasError(out ApiError error)
        {
            error = _error;

            return _error != null;
        }

        /// <summary>
        /// A success with an empty body passes this check, and its Result is then default.
        /// </summary>
        public ApiResponseChecked<TResponse> ThrowIfFailed()
        {
            if (HasError(out var error))
            {
                throw new ValbeTraException(error);
            }

            return new ApiResponseChecked<TResponse>(this);
        }
    }
}
