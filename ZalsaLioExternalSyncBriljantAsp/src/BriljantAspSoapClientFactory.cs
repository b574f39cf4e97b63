/*
 * Builds a repository around a new SOAP client whose binding is chosen from the endpoint's scheme,
 * with Basic credentials taken from the arguments. The two branches differ only in the binding's
 * security mode; the size limit, timeout and credentials are the same.
 */
using System;
using System.ServiceModel;
using ZalsaLio.ExternalSync.BriljantAsp.Connected_Services.BriljantAspSoap;
using ZalsaLio.ExternalSync.BriljantAsp.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp
{
    public class BriljantAspSoapClientFactory : IBriljantAspRepositoryFactory
    {
        public IBriljantAspRepository Create(string endpoint, string username, string password, int clientId)
        {
            if (endpoint.StartsWith("https"))
            {
                // Transport mode sends the Basic credentials inside TLS. 2147483647 is
                // int.MaxValue, which lifts the default receive limit so large GetData tables fit,
                // and a send may take up to ten minutes.
                var bindingHttps = new BasicHttpsBinding(BasicHttpsSecurityMode.Transport)
                {
                    Security = {
                        Transport = { ClientCredentialType = HttpClientCredentialType.Basic }
                    },
                    MaxReceivedMessageSize = 2147483647,
                    SendTimeout = TimeSpan.FromMinutes(10)
                };

                var serviceClientHttps = new BriljantASPSoapClient(bindingHttps, new EndpointAddress(endpoint));

                serviceClientHttps.ClientCredentials.UserName.UserName = username;
                serviceClientHttps.ClientCredentials.UserName.Password = password;

                return new BriljantAspRepository(serviceClientHttps, clientId);
            }

            // TransportCredentialOnly authenticates with Basic over plain HTTP, without TLS.
            var binding = new BasicHttpBinding(BasicHttpSecurityMode.TransportCredentialOnly)
            {
                Security = {
                    Transport = { ClientCredentialType = HttpClientCredentialType.Basic }
                },
                MaxReceivedMessageSize = 2147483647,
                SendTimeout = TimeSpan.FromMinutes(10)
            };

            var serviceClient = new BriljantASPSoapClient(binding, new EndpointAddress(endpoint));

            serviceClient.ClientCredentials.UserName.UserName = username;
            serviceClient.ClientCredentials.UserName.Password = password;

            return new BriljantAspRepository(serviceClient, clientId);
        }
    }
}
