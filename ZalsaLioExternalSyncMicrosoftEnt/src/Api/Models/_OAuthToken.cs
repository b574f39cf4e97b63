/*
 * Token endpoint reply; only access_token is read and any expiry field is ignored.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models
{
    public class _OAuthToken
    {
        [JsonPropertyName("access_token")]
        public string AccessToken { get; set; }
    }
}
