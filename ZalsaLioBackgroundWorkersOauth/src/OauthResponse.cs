/*
 * Registered OAuth entry read from the admin API's list, whose Id is used to delete it.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.BackgroundWorkers.Oauth;

public class OauthResponse
{
    [JsonPropertyName("id")]    
    public int Id { get; set; }        
    [JsonPropertyName("oauthIdentity")]
    public string OauthIdentity { get; set; }
}
