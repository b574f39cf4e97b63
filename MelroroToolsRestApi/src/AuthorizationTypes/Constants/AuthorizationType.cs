/*
 * Token-type names that HeaderAuthorization places before the token.
 */
namespace Melroro.Tools.RestApi.AuthorizationTypes.Constants
{
    public class AuthorizationType
    {
        public const string BASIC = "Basic";
        public const string BEARER = "Bearer";
    }
}
