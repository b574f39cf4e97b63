/*
 * Authenticates each request by putting a fixed API key under a named header, replacing any value
 * already set under that name.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.Infrastructure.ApiClient.Authentication;

public sealed class ApiKeyHeaderAuthentication : IApiAuthentication
{
	readonly string _headerName;
	readonly string _apiKey;

	public ApiKeyHeaderAuthentication(string headerName, string apiKey)
	{
		if (string.IsNullOrWhiteSpace(headerName)) throw new ArgumentException("Header name cannot be empty", nameof(headerName));
		if (string.IsNullOrEmpty(apiKey)) throw new ArgumentException("API key cannot be empty", nameof(apiKey));

		// A throwaway message checks at construction that the name is allowed as a request header.
		// A content header name such as Content-Type therefore fails here, instead of being
		// silently skipped by the unchecked TryAddWithoutValidation in Authenticate.
		using (var message = new HttpRequestMessage())
		{
			if (!message.Headers.TryAddWithoutValidation(headerName, apiKey))
				throw new ArgumentException($"'{headerName}' cannot be used as a request header.", nameof(headerName));
		}

		_headerName = headerName;
		_apiKey = apiKey;
	}

	public Task Authenticate(HttpRequestMessage request, CancellationToken cancellationToken)
	{
		request.Headers.Remove(_headerName);
		request.Headers.TryAddWithoutValidation(_headerName, _apiKey);
		return Task.CompletedTask;
	}
}
