/*
 * Wraps any failed API call in one exception. The exception carries the request method and URL,
 * the response status, reason, content type and body text, the elapsed time and a timeout flag.
 * Create builds it from the request and a response that may be null, reading the body in a way
 * that cannot throw. The message drops the URL's query string, while RequestUrl keeps the full
 * URL.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace ZalsaLio.Infrastructure.ApiClient;

public sealed class ApiException : Exception
{
	public ApiException(string requestMethod, string requestUrl, HttpStatusCode? statusCode, string reasonPhrase, string responseContentType, string responseData, TimeSpan elapsed, bool isTimeout, Exception innerException)
		: base(BuildMessage(requestMethod, requestUrl, innerException), innerException)
	{
		RequestMethod = requestMethod;
		RequestUrl = requestUrl;
		StatusCode = statusCode;
		ReasonPhrase = reasonPhrase;
		ResponseContentType = responseContentType;
		ResponseData = responseData;
		Elapsed = elapsed;
		IsTimeout = isTimeout;
	}

	public string RequestMethod { get; }
	public string RequestUrl { get; }
	public HttpStatusCode? StatusCode { get; }
	public string ReasonPhrase { get; }
	public string ResponseContentType { get; }
	public string ResponseData { get; }
	public TimeSpan Elapsed { get; }
	public bool IsTimeout { get; }

	/// <summary>
	/// These are lifted comparisons, so when no response arrived StatusCode is null and this is
	/// false.
	/// </summary>
	public bool IsSuccessStatusCode => StatusCode >= HttpStatusCode.OK && StatusCode < HttpStatusCode.MultipleChoices;

	internal static async Task<ApiException> Create(Exception innerException, HttpRequestMessage request, HttpResponseMessage response, TimeSpan elapsed)
	{
		string responseData = null;
		string responseContentType = null;
		if (response != null)
		{
			responseContentType = response.Content?.Headers.ContentType?.ToString();
			try { responseData = await response.ReadContentAsStringAsync().ConfigureAwait(false); } catch { } // don't want this exception handling to throw, so if we can't read for any reason, ignore and just return null
		}
		// IsTimeout is true only when no response came back and the inner error is a cancellation.
		// Send rethrows cancellations the caller asked for before this point, so a cancellation
		// seen here came from somewhere else.
		return new ApiException(request.Method.Method, FormatUrl(request.RequestUri), response?.StatusCode, response?.ReasonPhrase, responseContentType, responseData, elapsed, response == null && innerException is OperationCanceledException, innerException);
	}

	private static string FormatUrl(Uri uri) => uri is null ? null : uri.IsAbsoluteUri ? uri.AbsoluteUri : uri.OriginalString;

	private static string BuildMessage(string requestMethod, string requestUrl, Exception innerException)
	{
		var url = requestUrl;
		var queryStringIndex = url?.IndexOf('?') ?? -1;
		if (queryStringIndex >= 0) url = url.Substring(0, queryStringIndex);
		return $"{requestMethod} {url} failed: {innerException.Message}";
	}
}
