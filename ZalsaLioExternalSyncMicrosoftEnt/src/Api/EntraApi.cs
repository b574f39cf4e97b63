/*
 * Calls the Microsoft Graph v1.0 API for users, their managers and group members, using an OAuth
 * client-credentials token for the configured tenant. Each public method builds a URL and goes
 * through Get, which adds the bearer header from GetToken. Send then sends the request and
 * deserializes the JSON with one shared set of options. The token is fetched on the first call and
 * kept for every later call on the same instance. Manager and member listings follow
 * @odata.nextLink until it is absent, while the user delta is returned one page at a time.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models;
using ZalsaLio.ExternalSync.MicrosoftEntra.Imports;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api;

public class EntraApi : IEntraApi
{
    private static readonly string BaseUrl = ZalsaLio.Core.Types.OutsideHost.Url("https://graph.microsoft.com/v1.0/");
    /// <summary>
    /// UserModel properties outside this list, such as CompanyName and FaxNumber, are not
    /// requested.
    /// </summary>
    private const string UsersSelect = "id,displayName,jobTitle,mail,mobilePhone,officeLocation,userPrincipalName,city,accountEnabled,country,employeeId,employeeType,postalCode,state,streetAddress,userType,department";
    private readonly HttpClient _httpClient;
    private readonly UsersSyncConfig _config;

    /// <summary>
    /// Null until GetToken first succeeds; after that it is returned as is for every request
    /// through this instance, with no refresh.
    /// </summary>
    private string _accessToken;

    public EntraApi(HttpClient httpClient, UsersSyncConfig config)
    {
        _httpClient = httpClient;
        _config = config;
    }

    /// <summary>
    /// Returns only the first page; its NextLink or DeltaLink can be passed to GetUsersNextLink for
    /// the following request.
    /// </summary>
    public async Task<DeltaModel<UserModel>> GetUsersDelta(CancellationToken cancellationToken)
    {
        var url = $"{BaseUrl}users/delta?$select={UsersSelect}";
        return await Get<DeltaModel<UserModel>>(url, cancellationToken).ConfigureAwait(false);
    }

    public async Task<List<UsersManagersResponse>> GetUsersManagers(CancellationToken cancellationToken)
    {
        var result = new List<UsersManagersResponse>();
        var url = $"{BaseUrl}users?$select=id&$expand=manager($select=id)";

        // Loops until a page has no @odata.nextLink, which deserializes as null; DeltaModel is
        // reused here only for its NextLink and Value.
        while (url != null)
        {
            var response = await Get<DeltaModel<UserManagerModel>>(url, cancellationToken).ConfigureAwait(false);

            // ManagerId stays null when the expanded manager is absent from the user.
            foreach (var user in response.Value)
                result.Add(new UsersManagersResponse { UserId = user.Id, ManagerId = user.Manager?.Id });

            url = response.NextLink;
        }

        return result;
    }

    /// <summary>
    /// Fetches the absolute link as given; the result keeps only DeltaLink and Value from the
    /// response.
    /// </summary>
    public async Task<DeltaLinkModel<UserModel>> GetUsersNextLink(string nextLink, CancellationToken cancellationToken)
    {
        return await Get<DeltaLinkModel<UserModel>>(nextLink, cancellationToken).ConfigureAwait(false);
    }

    public async Task<List<string>> GetGroupMemberIds(string groupId, CancellationToken cancellationToken)
    {
        // Same paging as GetUsersManagers; groupId is placed into the path as given.
        var url = $"{BaseUrl}groups/{groupId}/members?$select=id";
        var ids = new List<string>();
        while (url != null)
        {
            var response = await Get<DeltaModel<GroupMemberModel>>(url, cancellationToken).ConfigureAwait(false);
            ids.AddRange(response.Value.Select(m => m.Id));
            url = response.NextLink;
        }
        return ids;
    }

    private string GetAuthenticationUrl()
    {
        return ZalsaLio.Core.Types.OutsideHost.Url($"https://login.microsoftonline.com/{_config.TenantId}/oauth2/v2.0/token");
    }

    private async Task<string> GetToken(CancellationToken cancellationToken)
    {
        if (_accessToken != null)
            return _accessToken;

        // Client-credentials grant: the .default scope asks for the application permissions
        // already granted to the app in the tenant.
        var request = new HttpRequestMessage(HttpMethod.Post, GetAuthenticationUrl())
        {
            Content = new FormUrlEncodedContent(new Dictionary<string, string>
            {
                {"client_id", _config.ClientId},
                {"client_secret", _config.ClientSecret},
                {"scope", "https://graph.microsoft.com/.default"},
                {"grant_type", "client_credentials"}
            })
        };

        // Uses Send directly, not Get, because this request needs no bearer header and Get would
        // call back into GetToken.
        var response = await Send<_OAuthToken>(request, cancellationToken).ConfigureAwait(false);

        _accessToken = response.AccessToken;
        return _accessToken;
    }

    private async Task<T> Get<T>(string url, CancellationToken cancellationToken)
    {
        var request = new HttpRequestMessage(HttpMethod.Get, url);
        request.Headers.Add("Authorization", "Bearer " + await GetToken(cancellationToken));
        return await Send<T>(request, cancellationToken).ConfigureAwait(false);
    }

    private async Task<T> Send<T>(HttpRequestMessage request, CancellationToken cancellationToken)
    {
        // Declared outside the try so the catch can attach whatever was received before the
        // failure; both stay null if SendAsync itself throws.
        string responseData = null;
        System.Net.HttpStatusCode? statusCode = null;

        try
        {
            var response = await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(false);
            statusCode = response.StatusCode;
            // The body is read before EnsureSuccessStatusCode so the text of an error response
            // still reaches the exception data.
            responseData = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            response.EnsureSuccessStatusCode();

            return JsonSerializer.Deserialize<T>(responseData, _jsonOptions);
        }
        catch (Exception ex)
        {
            // Any failure is rethrown as ApiException with the URL, method, body and status in
            // Data: a non-success status, a JSON error or a cancellation.
            throw new ApiException(ex.Message, ex)
                .AddData("URL", request.RequestUri.ToString())
                .AddData("Response", responseData)
                .AddData("StatusCode", (int?)statusCode)
                .AddData("Status", statusCode?.ToString())
                .AddData("Method", request.Method?.ToString());
        }
    }

    private static readonly JsonSerializerOptions _jsonOptions = new JsonSerializerOptions
    {
        PropertyNameCaseInsensitive = true,
        AllowTrailingCommas = true,
        PropertyNamingPolicy = JsonNamingPolicy.CamelCase
    };
}
