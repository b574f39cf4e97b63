/*
 * Wraps a REST service that issues a session token and returns the latest invoices grouped per
 * customer. The token is fetched the first time Token is read and cached for the object's
 * lifetime, and GetLatestInvoices sends it in an "Authenticate" header on each call.
 */
using Melroro.Tools.RestApi;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also;
using System.Text;
using Authenticate = ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also.Authenticate;

namespace ZalsaLio.ExternalSync.Also
{
    public class AlsoApi : RestApiCaller
    {
        private readonly string _alsoApiUsername;
        private readonly string _alsoApiPassword;
        private string _token;
        private string Token
        {
            get
            {
                // A null or empty token triggers authentication; once set, the token is never
                // refreshed by this class.
                if (string.IsNullOrEmpty(_token))
                {
                    _token = Authenticate();
                }
                return _token;
            }
        }

        public AlsoApi(string baseUrl, string username, string password) : base(baseUrl)
        {
            _alsoApiUsername = username;
            _alsoApiPassword = password;
        }

        private string Authenticate()
        {
            string response = Authenticate<string>(
                    new AuthenticateJsonRequest("GetSessionToken", new ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also.Authenticate(_alsoApiUsername, _alsoApiPassword), null));
            // Drops the first and last character of the response, so a 6-character response yields
            // the 4 between them; a response shorter than 2 characters throws.
            return response.Substring(1, response.Length - 2);
        }

        public Customer[] GetLatestInvoices()
        {
            var authorization = new CustomHeaderAuthorization("Authenticate", "CCPSessionId " + Token);
            return PostData<Customer[]>(new PostObjectRequest("getlatestinvoices", authorization, null, Encoding.UTF8));
        }
    }
}
