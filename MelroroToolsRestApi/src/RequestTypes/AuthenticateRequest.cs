/*
 * Authentication request that posts a username and password as a form-urlencoded password grant.
 * Default credentials are enabled on its client and JSON is accepted back. No authorization
 * strategy is applied to its client.
 */
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.Interfaces;
using System.Collections.Specialized;
using System.Linq;
using System.Net;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class AuthenticateRequest : BaseRequest, IAuthenticateRequest
    {
        private readonly string _username;
        private readonly string _password;
        public string AuthentcationData => GetAuthentcationData();

        public AuthenticateRequest(string url, string username, string password) : base(url, new EmptyAuthorization())
        {
            _username = username;
            _password = password;
        }

        public override WebClient CreateWebClient()
        {
            return new WebClient
            {
                UseDefaultCredentials = true,
                Headers =
                {
                    {HttpRequestHeader.ContentType, "application/x-www-form-urlencoded"},
                    {HttpRequestHeader.Accept, "application/json"}
                }
            };
        }

        /// <summary>
        /// Values are URL-encoded, keys are not. User "a b" with password "p&amp;q" gives
        /// "Username=a+b&amp;Password=p%26q&amp;Grant_Type=password". The string is built fresh on
        /// each read of AuthentcationData.
        /// </summary>
        private string GetAuthentcationData()
        {
            var reqparm = new NameValueCollection
            {
                { "Username", _username },
                { "Password", _password },
                { "Grant_Type", "password"},
            };
            return string.Join("&", reqparm.AllKeys.Select(a => a + "=" + WebUtility.UrlEncode(reqparm[a])));
        }
    }
}
