/*
 * Builds ValbeTra clients, each over a new HttpClient from the injected IHttpClientFactory, so
 * that factory handles the connections rather than each client.
 */
using System;
using System.Net.Http;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core;

namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra;

public class ValbeTraClientFactory : IValbeTraClientFactory
{
    private readonly IHttpClientFactory _httpClientFactory;

    public ValbeTraClientFactory(IHttpClientFactory httpClientFactory)
    {
        _httpClientFactory = httpClientFactory;
    }

    public IValbeTraClient Create(Uri apiBaseUri, IMelroroAuthentication melroroAuthentication)
    {
        var httpClient = _httpClientFactory.CreateClient();
        
        return new ValbeTraClient(apiBaseUri, httpClient, melroroAuthentication);
    }
}
