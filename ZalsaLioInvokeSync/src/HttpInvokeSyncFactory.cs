/*
 * Builds HttpInvokeSync instances, each wrapping a newly created remote API client that shares
 * this factory's logger and config service.
 */
using System;
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Client;
using ZalsaLio.Core.Services.ExternalSyncConfig;
using System.Net.Http;

using ZalsaLio.Core.SharedKernel.Configuration;
namespace ZalsaLio.InvokeSync;

public interface IHttpInvokeSyncFactory
{
	HttpInvokeSync Create();
}

public class HttpInvokeSyncFactory : IHttpInvokeSyncFactory
{
	private readonly IHttpClientFactory _httpClientFactory;
	private readonly ILogger<HttpInvokeSync> _logger;
	private readonly ISystemOptions _options;
	private readonly IExternalSyncConfigService _externalSyncConfigService;

	public HttpInvokeSyncFactory(IHttpClientFactory httpClientFactory, ILogger<HttpInvokeSync> logger, ISystemOptions options, IExternalSyncConfigService externalSyncConfigService)
	{
		_httpClientFactory = httpClientFactory;
		_logger = logger;
		_options = options;
		_externalSyncConfigService = externalSyncConfigService;
	}

	public HttpInvokeSync Create()
	{
		// Waits synchronously on the async client creation. The six-hour timeout keeps HttpClient
		// from cancelling long sync requests. Each call returns a new HttpInvokeSync with its own
		// in-flight list, so a duplicate is caught only within one instance.
		var client = ValbeTraClient.Create(_httpClientFactory, _options, _logger, httpClient => { httpClient.Timeout = TimeSpan.FromHours(6); }).GetAwaiter().GetResult();

		return new HttpInvokeSync(client, _logger, _externalSyncConfigService);
	}
}
