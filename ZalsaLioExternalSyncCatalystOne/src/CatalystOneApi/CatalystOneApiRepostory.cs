/*
 * Reads and writes user records through a remote REST API using WebClient. Each public call first
 * fetches a fresh OAuth access token, then passes it as an access_token query parameter. Reads use
 * the import credentials and writes use the export credentials. Both credential sets and the base
 * URL are taken from the factory model at construction. Users are read as one full export and
 * filtered in memory. Updates are sent as one bulk-import payload in the same USERS/USER envelope
 * the export returns.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi;

using ZalsaLio.ExternalSync.CatalystOne.Imports.Employee;

public class CatalystOneApiRepostory : ICatalystOneApiRepostory
{
    /// <summary>
    /// Appended to _baseUrl by plain string concatenation, so a base URL ending in "/" yields a
    /// doubled slash.
    /// </summary>
    private const string OAUTH_URL = "/api/v2/oauth2/token";
    private readonly ICatalystOneApiAuthentication _importAuthentication;
    private readonly ICatalystOneApiAuthentication _exportAuthentication;
    private readonly string _baseUrl;

    public CatalystOneApiRepostory(ICatalystOneApiFactoryModel factoryModel)
    {
        _importAuthentication = factoryModel.ImportAuthentication;
        _exportAuthentication = factoryModel.ExportAuthentication;
        _baseUrl = factoryModel.BaseUrl;
    }

    /// <summary>
    /// Requests a client-credentials token with a GET and pulls it out of the nested
    /// response.responseMessage.access_token path. No token is cached, so each public call makes
    /// two HTTP requests.
    /// </summary>
    private string GetAccessToken(ICatalystOneApiAuthentication authentication)
    {
        // The credentials and grant type travel as request headers, not as a form body.
        var headers = new Dictionary<string, string>()
        {
            {"client_id", authentication.ClientId},
            {"client_secret", authentication.ClientSecret},
            {"grant_type", "client_credentials"}
        };
        using (WebClient client = new WebClient())
        {
            foreach (var keyValuePair in headers)
            {
                client.Headers.Add(keyValuePair.Key,keyValuePair.Value);
            }

            var json = client.DownloadString(_baseUrl + OAUTH_URL);

            // Nothing is null-checked, so a reply without response or responseMessage throws
            // NullReferenceException instead of returning null.
            return JsonConvert.DeserializeObject<OAuthResponse>(json).Response.ResponseMessage.AccessToken;
        }
    }

    public IEnumerable<User> GetEmployees(IEmployeeDto dto)
    {
        string accessToken = GetAccessToken(_importAuthentication);

        using (WebClient client = new WebClient())
        {
            client.Headers.Add("content_type", "application/json");
            client.Encoding = Encoding.UTF8;

            var usersResponseText = client.DownloadString(_baseUrl + $"/api/v2/export?access_token={accessToken}");
            var usersResponse = JsonConvert.DeserializeObject<UsersResponse>(usersResponseText);
            // The cutoff is converted to UTC before the comparison. A Local 10:00 at UTC+2 becomes
            // 08:00 UTC, and an Unspecified value is treated as local. The comparison is strict,
            // so a user modified exactly at the cutoff is excluded.
            if (dto.FetchFromLastModified.HasValue)
            {
                var fetchFrom = dto.FetchFromLastModified.Value.ToUniversalTime();
                return usersResponse
                    .USERS
                    .USER
                    .Where(x => x.LAST_MODIFIED > fetchFrom)
                    .ToList();
            }
            // Without a cutoff, the deserialized list itself is returned with no copy or
            // filtering.
            return usersResponse.USERS.USER;
        }
    }

    public void UpdateEmployees(IEnumerable<User> users)
    {
        string accessToken = GetAccessToken(_exportAuthentication);
        // Wraps the users in the USERS/USER envelope; ToList materializes the sequence once here.
        var usersPayload = new UsersResponse()
        {
            USERS = new Users()
            {
                USER = users.ToList()
            }
        };
        using (WebClient client = new WebClient())
        {
            client.Headers.Add("content_type", "application/json");
            client.Encoding = Encoding.UTF8;
            var usersPayloadText = JsonConvert.SerializeObject(usersPayload);
            // UploadString sends the JSON with POST by default.
            var stringResult = client.UploadString(_baseUrl + $"/api/v2/bulkImport?access_token={accessToken}", usersPayloadText);
            JsonConvert.DeserializeObject<UsersResponse>(stringResult);
        }
    }
}
