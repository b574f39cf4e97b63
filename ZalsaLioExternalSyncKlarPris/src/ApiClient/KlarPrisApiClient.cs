/*
 * Calls KlarPris over HTTP and turns the JSON reply into wholesaler objects. Transport failures
 * and non-success status codes are raised as KlarPrisApiException.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using ZalsaLio.ExternalSync.KlarPris.ApiClient.Import;

namespace ZalsaLio.ExternalSync.KlarPris.ApiClient
{
    public class KlarPrisApiClient: IKlarPrisApi
    {
        public KlarPrisApiClient()
        {
        }
        
        public async Task<IEnumerable<CustomerWholeSaler>> GetCustomerWholesalers(Endpoint endpoint)
        {
            // A new HttpClient is created and disposed on each call.
            using (var client = new HttpClient())
            {
                // Reading AbsoluteUri can throw ConfigurationErrorsException, and this happens
                // before the try block, so that exception is not wrapped.
                var url = endpoint.AbsoluteUri;
                // This placeholder lets the catch block build its message when GetAsync throws;
                // its status is then the default 200 OK.
                var response = new HttpResponseMessage();
                try
                {
                    response = await client.GetAsync(url);
                }
                catch (Exception ex)
                {
                    throw new KlarPrisApiException(url, response, ex);
                }

                if (!response.IsSuccessStatusCode)
                {
                    throw new KlarPrisApiException(url, response);
                }
                var content = await response.Content.ReadAsStringAsync();
                // The body is expected to be a JSON array of wholesaler objects.
                return JsonConvert.DeserializeObject<IEnumerable<CustomerWholeSaler>>(content);
            }
        }
    }
}
