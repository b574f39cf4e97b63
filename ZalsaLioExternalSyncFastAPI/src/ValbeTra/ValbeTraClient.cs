/*
 * Sends JSON requests to ValbeTra and turns the replies into objects or exceptions. Post
 * serializes the request. SendRequestMessage applies the authentication strategy and sends the
 * message over the injected HttpClient. On success it returns the deserialized body; it throws
 * ValbeTraInternalServerError on a 500 and ValbeTraException on any other failure.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Entities.Workorder;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Shared;

namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra;

public class ValbeTraClient : IValbeTraClient
{
    private readonly Uri _baseUri;
    private readonly HttpClient _httpClient;
    private readonly IMelroroAuthentication _melroroAuthentication;

    internal ValbeTraClient(Uri baseUri, HttpClient httpClient, IMelroroAuthentication melroroAuthentication)
    {
        _baseUri = baseUri;
        _httpClient = httpClient;
        _melroroAuthentication = melroroAuthentication;
    }

    public IWorkorderEndpoint Workorder => new WorkorderEndpoint(this);

    /// <summary>
    /// Appends the endpoint to the base path as plain text, so the base must end with a slash: base
    /// path /api/ plus v1/x gives /api/v1/x, while /api would give /apiv1/x.
    /// </summary>
    private string BuildUrl(string endpoint)
    {
        var builder = new UriBuilder(_baseUri)
        {
            Path = _baseUri.AbsolutePath + endpoint
        };
        return builder.Uri.ToString();
    }

    internal async Task<TResponse> Post<TResponse, TRequest>(string endpoint, TRequest request)
    {
        var requestMessage = new HttpRequestMessage(HttpMethod.Post, BuildUrl(endpoint))
        {
            Content = new StringContent(
                Newtonsoft.Json.JsonConvert.SerializeObject(request),
                Encoding.UTF8,
                "application/json")
        };
        
        return await SendRequestMessage<TResponse>(requestMessage);
    }

    private async Task<TResponse> SendRequestMessage<TResponse>(HttpRequestMessage message)
    {
        // Authentication is added to each message just before it is sent, so every request built
        // by Post carries it.
        _melroroAuthentication.SetAuthenticaton(message);
        var response = await _httpClient.SendAsync(message);
        
        // The body is read before the status check so that it is available both for the result and
        // for the error messages.
        var content = await response.Content.ReadAsStringAsync();

        if (response.IsSuccessStatusCode)
        {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<TResponse>(content);
        }

        if (response.StatusCode == HttpStatusCode.InternalServerError)
        {
            var error = Newtonsoft.Json.JsonConvert.DeserializeObject<InternalServerErrorResponse>(content);
            throw new ValbeTraInternalServerError(error);
        }
        
        throw new ValbeTraException(response.ReasonPhrase + ": " + content);
    }
}

public class ValbeTraException : Exception
{
    public ValbeTraException(string content) : base(content)
    {
    }
    
}

public class ValbeTraInternalServerError : Exception
{
    /// <summary>
    /// A null error leaves a null message, so Exception falls back to its default text.
    /// </summary>
    public ValbeTraInternalServerError(InternalServerErrorResponse error) : base(error?.Message)
    {
    }
}
