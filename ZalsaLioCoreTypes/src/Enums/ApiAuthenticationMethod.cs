/*
 * Schemes are numbered 1 to 10 with no zero member, so default(ApiAuthenticationMethod) has no
 * name. The last four names are aliases of Basic and Oauth.
 */
namespace ZalsaLio.Core.Types.Enums
{
    public enum ApiAuthenticationMethod
    {
        Basic = 1,
        Oauth = 2,
        Bearer = 3,
        Digest = 4,
        Hoba = 5,
        Mutual = 6,
        Negotiate = 7,
        ScramSha1 = 8,
        ScramSha256 = 9,
        Vapid = 10,
        BasicAuth = Basic,
        BasicAuthentication = Basic,
        OAuth = Oauth,
        OAuth2 = Oauth,
    }
}
