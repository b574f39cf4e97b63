/*
 * Sets HTTP Basic authentication. The username and password are joined with a colon, encoded as
 * UTF-8 and Base64 once at construction, and that value goes into each request's Authorization
 * header.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.Infrastructure.ApiClient.Authentication;

public sealed class BasicAuthentication : IApiAuthentication
{
	readonly string _parameter;

	public BasicAuthentication(string username, string password)
	{
		// Empty strings are accepted; only null is rejected.
		if (username is null) throw new ArgumentNullException(nameof(username));
		if (password is null) throw new ArgumentNullException(nameof(password));
		_parameter = Convert.ToBase64String(Encoding.UTF8.GetBytes(username + ':' + password));
	}

	public Task Authenticate(HttpRequestMessage request, CancellationToken cancellationToken)
	{
		request.Headers.Authorization = new AuthenticationHeaderValue("Basic", _parameter);
		return Task.CompletedTask;
	}
}
