/*
 * Reconciles the OAuth identities held in the local salesman repository with those registered for
 * this system on an admin API. Sync fetches the registered list, posts each local identity that is
 * missing from it, then deletes by id each registered entry that matches no local identity. Every
 * request goes through SendAsync, which attaches Basic authorization.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using ZalsaLio.Core.Infrastructure.Salesman;
using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.BackgroundWorkers.Oauth;

public class OauthSyncService : IOauthSyncService
{
    private readonly ISalesmanRepository _salesmanRepository;
    private readonly ISystemOptions _systemOptions;
    private readonly HttpClient _httpClient;
    private static readonly byte[] AuthBytes = Encoding.Default.GetBytes("SHAREDSECRET:<shared-secret>");
    /// <summary>
    /// Static initializers run in textual order, so AuthBytes must stay declared above this line or
    /// it would still be null here.
    /// </summary>
    private static readonly string Auth = Convert.ToBase64String(AuthBytes);

    public OauthSyncService(ISalesmanRepository salesmanRepository, ISystemOptions systemOptions, HttpClient httpClient)
    {
        _salesmanRepository = salesmanRepository;
        _systemOptions = systemOptions;
        _httpClient = httpClient;
    }

    public async Task Sync()
    {
        // The URL is plain concatenation, so ApiAdmin needs a trailing slash for api/oauth to
        // start a new path segment.
        var getRequest = new HttpRequestMessage(HttpMethod.Get, _systemOptions.ApiAdmin + "api/oauth/" + _systemOptions.SystemId);
        var getResult = await SendAsync(getRequest);
        // A 404 means none are registered yet, so every local identity is added.
        OauthResponse[] existingOauths;
        if (getResult.StatusCode == HttpStatusCode.NotFound)
        {
            // no oauths registered
            existingOauths = Array.Empty<OauthResponse>();
        }
        else
        {
            // Any other non-success status throws here, which ends the sync before anything is
            // added or deleted.
            getResult.EnsureSuccessStatusCode();
            var content = await getResult.Content.ReadAsStringAsync();
            existingOauths = JsonSerializer.Deserialize<OauthResponse[]>(content);
        }
        var oauthIdentities = _salesmanRepository.OauthIdentities();

        foreach (var oauthIdentity in oauthIdentities)
        {
            // The comparison is ordinal and case-sensitive. For example, local {a, b} against
            // registered {b with id 7, c with id 9} posts a here, and the later loop deletes id 9.
            if (!existingOauths.Any(x => x.OauthIdentity == oauthIdentity))
            {
                //add scheme
                var request = new HttpRequestMessage(HttpMethod.Post, _systemOptions.ApiAdmin + "api/oauth");
                var data = JsonSerializer.Serialize(new AddOauthCommand()
                {
                    SystemId = _systemOptions.SystemId,
                    OauthIdentity = oauthIdentity
                });
                request.Content = new StringContent(data, Encoding.UTF8, "application/json");
                await SendAsync(request);
            }
        }

        foreach (var oauth in existingOauths)
        {
            if (!oauthIdentities.Any(x => x == oauth.OauthIdentity))
            {
                //delete scheme
                var request = new HttpRequestMessage(HttpMethod.Delete, $"{_systemOptions.ApiAdmin}api/oauth/{oauth.Id}");
                await SendAsync(request);
            }
        }
    }

    private async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request)
    {
        // Set on each request rather than as a client default, so the injected HttpClient's
        // default headers are left unchanged.
        request.Headers.Authorization = new AuthenticationHeaderValue("Basic", Auth);
        return await _httpClient.SendAsync(request);
    }
}
