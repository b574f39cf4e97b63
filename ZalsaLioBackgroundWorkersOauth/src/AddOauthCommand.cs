/*
 * JSON body posted to the admin API to register one system's OAuth identity.
 */
namespace ZalsaLio.BackgroundWorkers.Oauth;

public class AddOauthCommand
{
    public string SystemId { get; set; }
    public string OauthIdentity { get; set; }
}
