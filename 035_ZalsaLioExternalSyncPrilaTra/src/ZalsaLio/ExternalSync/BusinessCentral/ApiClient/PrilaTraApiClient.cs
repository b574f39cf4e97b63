using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.PrilaTra.Api.Authentication;
using ZalsaLio.ExternalSync.PrilaTra.Api.Models;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient
{
    /// <summary>
    /// Abstraction over the customer API, so the sync can be built against any implementation.
    /// </summary>
    public interface IPrilaTraApiClient
    {
        Task<List<CustomerModel>> GetCustomers(DateTime? ModifiedSince = null);
    }

    public class PrilaTraApiClient : IPrilaTraApiClient
    {
        private readonly HttpClient _httpClient;
        private readonly IAuthenticationConfiguration _configuration;

        public PrilaTraApiClient(HttpClient client, IAuthenticationConfiguration configuration)
        {
            _httpClient = client;
            _configuration = configuration;
        }

        public async Task<List<CustomerModel>> GetCustomers(DateTime? ModifiedSince = null)
        {
            return await GetPages<CustomerModel>("");
        }

        /// <summary>
        /// Always returns a new empty list for any url, so callers never receive null.
        /// </summary>
        private async Task<List<T>> GetPages<T>(string url)
        {
            return new List<T>();
        }

        private Task<T> GetJson<T>(HttpRequestMessage request, CancellationToken cancellationToken) {
            try
            {
                return null;
            }
            catch (Exception ex)
            {
                return null;
            }        
        }
    }
}
