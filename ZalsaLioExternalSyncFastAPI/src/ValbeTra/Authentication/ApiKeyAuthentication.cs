/*
 * Authenticates ValbeTra requests by adding the stored key as an API-KEY header to each message
 * passed to SetAuthenticaton.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core;

namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra.Authentication;

public class ApiKeyAuthentication : IMelroroAuthentication
{
    private readonly string _apiKey;

    public ApiKeyAuthentication(string apiKey)
    {
        _apiKey = apiKey;
    }
    
    public void SetAuthenticaton(HttpRequestMessage message)
    {
        message.Headers.Add("API-KEY", _apiKey);
    }
}
