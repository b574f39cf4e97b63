/*
 * Fluent builder for one HTTP call. It collects headers, query parameters, a body and an
 * authentication. Send then builds an HttpRequestMessage, applies the authentication, sends the
 * message through the client's HttpClient and hands the response to a parser. Non-success status
 * codes and parser errors are thrown as ApiException, while a cancellation the caller requested is
 * rethrown as is. The response is disposed when Send ends, so a parser must read everything it
 * needs before it returns.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.Infrastructure.ApiClient;

public sealed class ApiRequest
{
	public readonly AbstractApiClient ApiClient;
	private readonly HttpMethod _requestMethod;
	private readonly string _requestUri;
	private readonly List<KeyValuePair<string, string>> _requestHeaders = new List<KeyValuePair<string, string>>();
	private QueryStringBuilder _queryStringBuilder = null;
	private HttpContent _requestContent = null;
	private IApiAuthentication _authentication = null;

	public ApiRequest(AbstractApiClient apiClient, HttpMethod method, string uri)
	{
		ApiClient = apiClient;
		_requestMethod = method;
		_requestUri = uri;
		// Starts with the client's default authentication. WithAuthentication replaces it for this
		// request only, and passing null turns it off.
		_authentication = apiClient.Authentication;
	}

	public ApiRequest WithAuthentication(IApiAuthentication authentication)
	{
		_authentication = authentication;
		return this;
	}

	public ApiRequest Header(KeyValuePair<string, string> pair)
	{
		_requestHeaders.Add(pair);
		return this;
	}

	public ApiRequest Header(string name, string value)
		=> Header(new KeyValuePair<string, string>(name, value));

	public ApiRequest QueryParam(string name, object value, QueryStringNullValueHandling nullValueHandling = QueryStringNullValueHandling.Ignore)
	{
		// Builder parameters cannot be mixed with a query string already written in the URI,
		// because the builder's output is always joined on with a '?'.
		if (_requestUri.IndexOf('?') >= 0) throw new System.InvalidOperationException("URI already contains query parameters.");
		if (string.IsNullOrWhiteSpace(name)) throw new System.ArgumentException("Query parameter name cannot be empty", nameof(name));
		(_queryStringBuilder ??= new QueryStringBuilder()).Add(name, value, nullValueHandling);
		return this;
	}

	public ApiRequest WithContent(HttpContent content)
	{
		if (_requestContent != null) throw new System.InvalidOperationException("HTTP request body was already set.");
		_requestContent = content;
		return this;
	}

	public HttpRequestMessage CreateHttpRequestMessage()
	{
		var queryString = _queryStringBuilder?.QueryString;
		// Example: "items" with parameters a=1 and b=2 gives "items?a=1&b=2". With no parameters
		// the URI is used unchanged.
		var uri = string.IsNullOrEmpty(queryString) ? _requestUri : _requestUri + '?' + queryString;
		var message = new HttpRequestMessage(_requestMethod, uri);
		foreach (var header in _requestHeaders)
		{
			// Headers.Add validates names, so a content header such as Content-Type added with
			// Header throws here; such headers belong on the HttpContent.
			message.Headers.Add(header.Key, header.Value);
		}
		if (_requestContent != null)
		{
			message.Content = _requestContent;
		}
		return message;
	}

	public string BaseAddress => ApiClient.HttpClient.BaseAddress?.ToString();

	public async Task Send(CancellationToken cancellationToken = new CancellationToken())
		=> await Send<object>((_, __) => Task.FromResult<object>(null), cancellationToken).ConfigureAwait(false);

	public Task<T> Send<T>(System.Func<HttpResponseMessage, Task<T>> parser, CancellationToken cancellationToken = new CancellationToken())
		=> Send<T>((response, _) => parser(response), cancellationToken);

	public async Task<T> Send<T>(System.Func<HttpResponseMessage, CancellationToken, Task<T>> parser, CancellationToken cancellationToken = default)
	{
		var request = CreateHttpRequestMessage();
		if (_authentication != null)
		{
			// Authentication runs after the message is built, so it sees headers set with Header
			// and can overwrite them.
			await _authentication.Authenticate(request, cancellationToken).ConfigureAwait(false);
		}
		HttpResponseMessage response = null;
		Stopwatch elapsed = Stopwatch.StartNew();
		try
		{
			// ResponseContentRead buffers the whole body before SendAsync returns, so the parser
			// can read it from memory.
			response = await ApiClient.HttpClient.SendAsync(request, HttpCompletionOption.ResponseContentRead, cancellationToken).ConfigureAwait(false);
			if (!response.IsSuccessStatusCode)
			{
				throw new HttpRequestException(string.Format(CultureInfo.InvariantCulture, "Response status code does not indicate success: {0} ({1}).", (int)response.StatusCode, response.ReasonPhrase));
			}
			return await parser(response, cancellationToken).ConfigureAwait(false);
		}
		catch (System.OperationCanceledException) when (cancellationToken.IsCancellationRequested)
		{
			throw;
		}
		catch (System.Exception ex)
		{
			throw await ApiException.Create(ex, request, response, elapsed.Elapsed).ConfigureAwait(false);
		}
		finally
		{
			response?.Dispose();
		}
	}
}
