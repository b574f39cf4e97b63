/*
 * Sets a Bearer Authorization header from a token that is either fixed or fetched through a
 * callback on every request.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.Infrastructure.ApiClient.Authentication;

public sealed class BearerTokenAuthentication : IApiAuthentication
{
	readonly Func<CancellationToken, Task<string>> _getToken;

	public BearerTokenAuthentication(Func<CancellationToken, Task<string>> getToken)
	{
		_getToken = getToken ?? throw new ArgumentNullException(nameof(getToken));
	}

	public BearerTokenAuthentication(string token)
	{
		if (string.IsNullOrWhiteSpace(token)) throw new ArgumentException("Token cannot be empty", nameof(token));
		var result = Task.FromResult(token);
		// The fixed token is wrapped once in a completed task, and every call returns that same
		// task.
		_getToken = _ => result;
	}

	public async Task Authenticate(HttpRequestMessage request, CancellationToken cancellationToken)
	{
		var token = await _getToken(cancellationToken).ConfigureAwait(false);
		// This throws before sending. It is outside Send's try block, so it is not wrapped in
		// ApiException.
		if (string.IsNullOrWhiteSpace(token)) throw new InvalidOperationException("The token provider returned an empty token.");
		request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
	}
}
