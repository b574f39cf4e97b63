/*
 * JSON shape of the token endpoint's reply. It is nested as response, then responseMessage, which
 * holds the access and refresh tokens with their lifetimes as longs.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi;

public class OAuthResponse
{
    [JsonProperty("response")]
    public Response Response { get; set; }
}

public class Response
{
    /// <summary>
    /// Kept as a string; the repository reads the token without checking this code.
    /// </summary>
    [JsonProperty("code")]
    public string Code { get; set; }

    [JsonProperty("responseMessage")]
    public Responsemessage ResponseMessage { get; set; }
}

public class Responsemessage
{
    [JsonProperty("access_token")]
    public string AccessToken { get; set; }

    [JsonProperty("expires_in")]
    public long ExpiresIn { get; set; }

    [JsonProperty("refresh_token")]
    public string RefreshToken { get; set; }

    [JsonProperty("refresh_token_expires_in")]
    public long RefreshTokenExpiresIn { get; set; }
}
