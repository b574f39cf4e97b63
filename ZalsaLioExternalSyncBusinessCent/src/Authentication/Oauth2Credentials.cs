/*
 * OAuth2 client-credentials settings for the Business Central API. The tenant path is cut from the
 * configured endpoint on each read. The authority and the fixed .default scope are built from it.
 */
using ZalsaLio.Core.SharedKernel.Oauth2;
using System;
using System.Linq;

namespace ZalsaLio.ExternalSync.BusinessCentral.Authentication
{
    public class Oauth2Credentials : IOauth2Credentials
    {
        private readonly string _endpoint;
        public Oauth2Credentials(string clientId, string clientSecret, string endpoint)
        {
            ClientId = clientId;
            ClientSecret = clientSecret;
            _endpoint = endpoint;
        }

        public string ClientId { get; }
        public string ClientSecret { get; }
        /// <summary>
        /// Derived on every read, so a malformed URL fails when TenantId or Authority is used, not
        /// in the constructor.
        /// </summary>
        public string TenantId => ParseTenantIdFromEndpoint(_endpoint);
        public string Authority => ZalsaLio.Core.Types.OutsideHost.Url($"https://login.microsoftonline.com/" + $"{TenantId}/oauth2/v2.0/token");
        public string[] Scope => new[] { "https://api.businesscentral.dynamics.com/.default" };

        private static string ParseTenantIdFromEndpoint(string url)
        {
            try
            {
                var split = url.Split('/');
                return string.Join("/", split[4], split[5]);
            }catch(Exception e)
            {
                // The first error is kept as the inner exception.
                throw new Exception("Badly formatted URL. Check configuration.", e);
            }
            
        }
    }
}
