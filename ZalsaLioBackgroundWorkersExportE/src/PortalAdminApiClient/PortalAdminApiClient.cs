/*
 * Sends create, lookup, update and delete calls for companies, installations, subdivisions and
 * users to the portal admin HTTP API, and parses the JSON replies with Newtonsoft.Json. Each
 * public API method first awaits Authenticate, which logs in once and keeps a bearer token in
 * _token. It then builds a URL from BASE_URL and hands it to one of the private helpers Get, Post,
 * PostWithoutResponse, PutWithoutResponse or Delete. Those helpers read _token while they build
 * the message, so authentication has to finish before a request is constructed. On failure, all
 * helpers except Delete attach a dictionary of URL, method and bodies to the log scope, then
 * rethrow; Delete instead wraps the error in a new exception.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using ZalsaLio.Core.Types;
using ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request;
using ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Response;

namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient;

public class PortalAdminApiClient : IPortalAdminApiClient
{
    /// <summary>
    /// Prefix for every API path below. The paths are appended with no separator, so the trailing
    /// slash in this value is what divides it from segments such as Companies.
    /// </summary>
    private const string BASE_URL = "https://admin.portal.example/api/";
    /// <summary>
    /// Absolute login address used only by Authenticate; it does not go through BASE_URL.
    /// </summary>
    private const string AUTHENTICATION_ENDPOINT = "https://auth.portal.example/api/Authentication/authenticateuser";
    /// <summary>
    /// Credentials sent by Authenticate. Post writes [REDACTED] in its log scope in place of this
    /// login call's request and response bodies.
    /// </summary>
    private const string USERNAME = "<portal-admin-username>";
    private const string PASSWORD = "<portal-admin-password>";

    private readonly ILogger<PortalAdminApiClient> _logger;

    private readonly HttpClient _httpClient;

    /// <summary>
    /// Token shared by every helper as the Bearer header. It is set by Authenticate and kept for
    /// the life of this instance.
    /// </summary>
    private string _token = string.Empty;

    /// <summary>
    /// The HttpClient is injected and reused for every request; this class neither creates nor
    /// disposes it.
    /// </summary>
    public PortalAdminApiClient(ILogger<PortalAdminApiClient> logger, HttpClient httpClient)
    {
        _logger = logger;
        _httpClient = httpClient;
    }

    /// <summary>
    /// Returns the integer that the API sends as the reply body. A body that is not a JSON integer
    /// surfaces as a JsonException from Post.
    /// </summary>
    public async Task<int> ExportCompany(CreateCompanyRequest createCompanyRequest)
    {
        await Authenticate();
        // BASE_URL is const, so this interpolated string is a compile-time constant.
        const string url = $"{BASE_URL}Companies";
        return await Post<CreateCompanyRequest, int>(url, createCompanyRequest);
    }

    /// <summary>
    /// Installations are posted to the Endpoints resource, which is the same resource
    /// DeleteExportedInstallation deletes from.
    /// </summary>
    public async Task<int> ExportInstallation(CreateInstallationRequest createInstallationRequest)
    {
        await Authenticate();
        const string url = $"{BASE_URL}Endpoints";
        return await Post<CreateInstallationRequest, int>(url, createInstallationRequest);
    }

    /// <summary>
    /// The company id goes into the path, so the url is built at run time. For example,
    /// portalAdminCompanyId 42 gives BASE_URL followed by Companies/42/subdivision.
    /// </summary>
    public async Task<int> ExportSubdivision(CreateSubdivisionRequest createSubdivisionRequest, int portalAdminCompanyId)
    {
        await Authenticate();
        var url = BASE_URL + $"Companies/{portalAdminCompanyId}/subdivision";
        return await Post<CreateSubdivisionRequest, int>(url, createSubdivisionRequest);
    }

    public async Task<int> ExportUser(CreateUserRequest createUserRequest)
    {
        await Authenticate();
        const string url = $"{BASE_URL}Users";
        return await Post<CreateUserRequest, int>(url, createUserRequest);
    }

    /// <summary>
    /// Looks up one user by numeric database id; for example, 7 gives Users/7. The string overload
    /// below runs a query instead and returns a list.
    /// </summary>
    public async Task<GetUserResponse> GetUser(int portalAdminUserDbId)
    {
        await Authenticate();
        var url = BASE_URL + $"Users/{portalAdminUserDbId}";
        return await Get<GetUserResponse>(url);
    }

    public async Task<GetUsersResponse> GetUser(string portalAdminUserId)
    {
        await Authenticate();
        // The id is placed into the Filter query exactly as given; for example, abc gives
        // Users/queryall?Filter=Userid=abc.
        var url = $"{BASE_URL}Users/queryall?Filter=Userid={portalAdminUserId}";
        return await Get<GetUsersResponse>(url);
    }

    public async Task<GetSubdivisionsResponse> GetSubdivisionsByUser(int portalAdminCompanyId, int? salesmanPortalAdminUserDbId)
    {
        await Authenticate();
        // When salesmanPortalAdminUserDbId is null, the interpolation yields an empty string, so
        // the path ends in querysubdivisions/ with no id after it.
        var url =
            $"{BASE_URL}Companies/{portalAdminCompanyId}/querysubdivisions/{salesmanPortalAdminUserDbId}";
        return await Get<GetSubdivisionsResponse>(url);
    }

    /// <summary>
    /// A failure here arrives as the wrapped exception thrown by Delete, not as a logged rethrow.
    /// </summary>
    public async Task DeleteExportedInstallation(int installationId)
    {
        await Authenticate();
        var url = BASE_URL + $"Endpoints/{installationId}";
        await Delete(url);
    }

    public async Task DeleteExportedSubdivision(int companyId, int subdivisionId)
    {
        await Authenticate();
        // Both ids go into the path; for example, company 3 and subdivision 9 give
        // Companies/3/subdivision/9.
        var url = BASE_URL + $"Companies/{companyId}/subdivision/{subdivisionId}";
        await Delete(url);
    }

    public async Task UpdateSubdivisionOnUser(UpdateSubdivisionOnUserRequest updateSubdivisionOnUserRequest)
    {
        await Authenticate();
        const string url = $"{BASE_URL}Users/addorupdatesubdivision";
        // No reply object is expected; PostWithoutResponse only checks the status code.
        await PostWithoutResponse(url, updateSubdivisionOnUserRequest);
    }

    public async Task UpdateDetailsOnUser(UpdateDetailsOnUserRequest updateDetailsOnUserRequest)
    {
        await Authenticate();
        // The path is built from data.userDbId, so data must be set. If data is null, a
        // NullReferenceException is thrown after authentication and before any request is sent.
        var url = BASE_URL + $"Users/{updateDetailsOnUserRequest.data.userDbId}";
        await PutWithoutResponse(url, updateDetailsOnUserRequest);
    }

    /// <summary>
    /// This request type comes from the Service namespace rather than from Request.
    /// </summary>
    public async Task RemoveUserFromSubdivision(Service.RemoveUserFromSubdivisionRequest removeUserFromSubdivisionRequest)
    {
        await Authenticate();
        const string url = $"{BASE_URL}Users/removesubdivision";
        await PostWithoutResponse(url, removeUserFromSubdivisionRequest);
    }

    public async Task RemoveUserFromCompany(RemoveUserFromCompanyRequest removeUserFromSubdivisionRequest)
    {
        await Authenticate();
        const string url = $"{BASE_URL}Users/removecompany";
        await PostWithoutResponse(url, removeUserFromSubdivisionRequest);
    }

    public async Task AddOrUpdateCompanyOnUser(AddOrUpdateCompanyOnUserRequest addOrUpdateCompanyOnUser)
    {
        await Authenticate();
        const string url = $"{BASE_URL}Users/addorupdatecompany";
        await PostWithoutResponse(url, addOrUpdateCompanyOnUser);
    }

    public async Task<GetSubdivisionsResponse> GetSubdivision(int portalAdminCompanyId, int rekylCompanyId)
    {
        await Authenticate();
        // Filters one company's subdivisions by external number. For example, company 42 and
        // rekylCompanyId 1001 give
        // Companies/42/querysubdivisions?Filter=externalCompanyNumber=1001.
        var url = BASE_URL + $"Companies/{portalAdminCompanyId}/querysubdivisions?Filter=externalCompanyNumber={rekylCompanyId}";
        return await Get<GetSubdivisionsResponse>(url);
    }

    public async Task<GetCompanyByFiscalIdResponse> GetCompanyByVatNumber(string vatNumber)
    {
        await Authenticate();
        // The VAT number is inserted into the path as given; the reply carries only companyId.
        var url = $"{BASE_URL}Companies/GetCompanyByFiscalID/{vatNumber}";
        return await Get<GetCompanyByFiscalIdResponse>(url);
    }

    public async Task<bool> UserExists(string email)
    {
        await Authenticate();
        var url = $"{BASE_URL}Users/{email}/exists";
        // Returns the parsed JSON boolean. A body of false comes back as false rather than
        // throwing, because the null check in Get fires only on a null result, and a bool is never
        // null.
        return await Get<bool>(url);
    }

    /// <summary>
    /// Only authenticates if we don't have a token already.
    /// </summary>
    private async Task Authenticate()
    {
        // IsNullOrWhiteSpace treats a token made only of spaces as missing, so such a token
        // triggers a fresh login.
        if (!string.IsNullOrWhiteSpace(_token))
        {
            return;
        }

        var request = new AuthenticationRequest
        {
            Username = USERNAME,
            Password = PASSWORD
        };
        // The login goes through Post, where the type check on AuthenticationRequest keeps these
        // bodies out of the log scope.
        var response = await Post<AuthenticationRequest, AuthenticationResponse>(AUTHENTICATION_ENDPOINT, request);
        // If a successful reply has no token field, _token becomes null, and the next call logs in
        // again.
        _token = response.token;
    }

    /// <summary>
    /// Sends a GET carrying the bearer token and returns the body parsed as TResponse. The content
    /// is checked for emptiness before EnsureSuccessStatusCode. An error reply with an empty body
    /// therefore surfaces as a plain Exception, while one with a body is recorded and then raises
    /// HttpRequestException.
    /// </summary>
    private async Task<TResponse> Get<TResponse>(string url)
    {
        var request = new HttpRequestMessage(HttpMethod.Get, OutsideHost.Url(url));
        // Every helper sends this X-Requesting-System header; only Get also asks for JSON through
        // the accept header.
        request.Headers.Add("X-Requesting-System", "REKYL");
        request.Headers.Add("accept", "application/json");
        request.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", _token);

        // This context becomes a logging scope only inside the catch blocks, so successful calls
        // log nothing.
        var log = new Dictionary<string, object>()
        {
            { "URL", request.RequestUri.AbsoluteUri },
            { "Method", request.Method.Method },
        };

        try
        {
            var response = await _httpClient.SendAsync(request);

            if (response.Content == null) throw new Exception("Response content was null.");
            var responseContent = await response.Content.ReadAsStringAsync();
            if (string.IsNullOrWhiteSpace(responseContent)) throw new Exception("Received empty response content.");

            log.Add("Response", responseContent);
            response.EnsureSuccessStatusCode();

            var deserializedResponse = JsonConvert.DeserializeObject<TResponse>(responseContent);
            // A null result, such as from the body null, becomes an Exception with no message,
            // which the last catch logs as unexpected.
            return deserializedResponse ?? throw new Exception();
        }
        catch (HttpRequestException httpRequestException)
        {
            // The catches run in order. HttpRequestException from SendAsync or
            // EnsureSuccessStatusCode is caught first, then JsonException from parsing, and every
            // other failure, including the empty-content checks, falls to the general catch. Each
            // one rethrows with throw, which keeps the original stack trace.
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", httpRequestException);
            _logger?.LogError("Failed to make an HTTP request to the server.");
            throw;
        }
        catch (JsonException jsonException)
        {
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", jsonException);
            _logger?.LogError("Failed to parse the server's response.");
            throw;
        }
        catch (Exception exception)
        {
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", exception);
            _logger?.LogError("An unexpected error occurred during the export.");
            throw;
        }
    }

    /// <summary>
    /// Serializes request to JSON, posts it and parses the reply as TResponse, with the same order
    /// of checks and catches as Get.
    /// </summary>
    private async Task<TResponse> Post<T, TResponse>(string url, T request)
    {
        var message = new HttpRequestMessage(HttpMethod.Post, OutsideHost.Url(url));
        var requestContent = JsonConvert.SerializeObject(request);
        message.Content = new StringContent(requestContent, Encoding.UTF8, "application/json");
        message.Headers.Add("X-Requesting-System", "REKYL");
        message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", _token);

        // This flag is true only for the login call. It replaces both the logged request and the
        // logged response with [REDACTED], so the credentials and the returned token do not enter
        // the scope.
        var isAuthenticationRequest = request is AuthenticationRequest;
        var log = new Dictionary<string, object>()
        {
            { "URL", message.RequestUri.AbsoluteUri },
            { "Method", message.Method.Method },
            { "Request", isAuthenticationRequest ? "[REDACTED]" : requestContent },
        };

        try
        {
            var response = await _httpClient.SendAsync(message);

            if (response.Content == null) throw new Exception("Received empty response content.");
            var responseContent = await response.Content.ReadAsStringAsync();
            if (string.IsNullOrWhiteSpace(responseContent))
                throw new Exception("Received empty response content.");

            log.Add("Response", isAuthenticationRequest ? "[REDACTED]" : responseContent);
            response.EnsureSuccessStatusCode();

            var deserializedResponse = JsonConvert.DeserializeObject<TResponse>(responseContent);
            return deserializedResponse ?? throw new Exception();
        }
        catch (HttpRequestException httpRequestException)
        {
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", httpRequestException);
            _logger?.LogError("Failed to make an HTTP request to the server.");
            throw;
        }
        catch (JsonException jsonException)
        {
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", jsonException);
            _logger?.LogError("Failed to parse the server's response.");
            throw;
        }
        catch (Exception exception)
        {
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", exception);
            _logger?.LogError("An unexpected error occurred during the export.");
            throw;
        }
    }

    /// <summary>
    /// Sends request as a JSON PUT and returns nothing. The reply body is read only so it can be
    /// logged; EnsureSuccessStatusCode alone decides success.
    /// </summary>
    private async Task PutWithoutResponse<T>(string url, T request)
    {
        var message = new HttpRequestMessage(HttpMethod.Put, OutsideHost.Url(url));
        var requestContent = JsonConvert.SerializeObject(request);
        message.Content = new StringContent(requestContent, Encoding.UTF8, "application/json");
        message.Headers.Add("X-Requesting-System", "REKYL");
        message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", _token);

        var log = new Dictionary<string, object>()
        {
            { "URL", message.RequestUri.AbsoluteUri },
            { "Method", message.Method.Method },
            { "Request", requestContent },
        };

        try
        {
            var response = await _httpClient.SendAsync(message);

            if (response.Content == null) throw new Exception("Received empty response content.");
            var responseContent = await response.Content.ReadAsStringAsync();

            if (response.Content == null)
            {
                response.EnsureSuccessStatusCode();
                return;
            }

            // The reply text, even when empty, is recorded before the status check, so a failing
            // PUT's body appears in the error scope.
            log.Add("Response", responseContent);
            response.EnsureSuccessStatusCode();
        }
        catch (HttpRequestException httpRequestException)
        {
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", httpRequestException);
            _logger?.LogError("Failed to make an HTTP request to the server.");
            throw;
        }
        catch (JsonException jsonException)
        {
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", jsonException);
            _logger?.LogError("Failed to parse the server's response.");
            throw;
        }
        catch (Exception exception)
        {
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", exception);
            _logger?.LogError("An unexpected error occurred during the export.");
            throw;
        }
    }

    /// <summary>
    /// Works like PutWithoutResponse but uses POST, and an empty or whitespace reply body skips the
    /// Response entry.
    /// </summary>
    private async Task PostWithoutResponse<T>(string url, T request)
    {
        var message = new HttpRequestMessage(HttpMethod.Post, OutsideHost.Url(url));
        var requestContent = JsonConvert.SerializeObject(request);
        message.Content = new StringContent(requestContent, Encoding.UTF8, "application/json");
        message.Headers.Add("X-Requesting-System", "REKYL");
        message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", _token);

        var log = new Dictionary<string, object>()
        {
            { "URL", message.RequestUri.AbsoluteUri },
            { "Method", message.Method.Method },
            { "Request", requestContent },
        };

        try
        {
            var response = await _httpClient.SendAsync(message);

            if (response.Content == null) throw new Exception("Received empty response content.");
            var responseContent = await response.Content.ReadAsStringAsync();

            // For example, a 204 reply with no body returns here once its status passes. A 400
            // with an empty body throws HttpRequestException here and is logged without a Response
            // entry.
            if (string.IsNullOrWhiteSpace(responseContent))
            {
                response.EnsureSuccessStatusCode();
                return;
            }

            log.Add("Response", responseContent);
            response.EnsureSuccessStatusCode();
        }
        catch (HttpRequestException httpRequestException)
        {
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", httpRequestException);
            _logger?.LogError("Failed to make an HTTP request to the server.");
            throw;
        }
        catch (JsonException jsonException)
        {
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", jsonException);
            _logger?.LogError("Failed to parse the server's response.");
            throw;
        }
        catch (Exception exception)
        {
            using var scope = _logger.BeginScope(log);
            log.Add("Exception", exception);
            _logger?.LogError("An unexpected error occurred during the export.");
            throw;
        }
    }

    /// <summary>
    /// This method is only used for reverting the export - that's why it has slightly different exception handling.
    /// </summary>
    private async Task Delete(string url)
    {
        // Sends no body and reads none, and opens no log scope. Any failure, including a
        // non-success status, is rethrown as a new Exception that carries the original as
        // InnerException.
        var request = new HttpRequestMessage(HttpMethod.Delete, OutsideHost.Url(url));
        request.Headers.Add("X-Requesting-System", "REKYL");
        request.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", _token);

        try
        {
            var response = await _httpClient.SendAsync(request);
            response.EnsureSuccessStatusCode();
        }
        catch (Exception exception)
        {
            throw new Exception("Failed to make an HTTP request to the server to revert recently created items.",
                exception);
        }
    }
}

/// <summary>
/// Login reply; Authenticate reads only token from it.
/// </summary>
public class AuthenticationResponse
{
    public string status { get; set; }
    public string token { get; set; }
}

/// <summary>
/// The attributes map these properties to lowercase username and password in the JSON body.
/// </summary>
public class AuthenticationRequest
{
    [JsonProperty("username")]
    public string Username { get; set; }

    [JsonProperty("password")]
    public string Password { get; set; }
}
