/*
 * Base for API clients. It holds one HttpClient, plus default JSON options and authentication that
 * later requests read. It starts a fluent ApiRequest for each HTTP verb, and every verb goes
 * through the virtual Request.
 */
using System.Net.Http;
using System.Text.Json;

namespace ZalsaLio.Infrastructure.ApiClient;

public abstract class AbstractApiClient
{
	public readonly HttpClient HttpClient;

	protected AbstractApiClient(HttpClient httpClient)
	{
		HttpClient = httpClient;
	}

	public JsonSerializerOptions JsonSerializerOptions { get; set; } = null;
	public IApiAuthentication Authentication { get; set; } = null;

	public virtual ApiRequest Request(HttpMethod method, string uri) => new ApiRequest(this, method, uri);

	public ApiRequest Get(string uri) => Request(HttpMethod.Get, uri);
	public ApiRequest Post(string uri) => Request(HttpMethod.Post, uri);
	public ApiRequest Put(string uri) => Request(HttpMethod.Put, uri);
	public ApiRequest Patch(string uri) => Request(_patch, uri);
	public ApiRequest Delete(string uri) => Request(HttpMethod.Delete, uri);

	/// <summary>
	/// Built once from its name, so every Patch call reuses this same HttpMethod instance.
	/// </summary>
	static readonly HttpMethod _patch = new HttpMethod("PATCH");
}
