/*
 * Declares the two remote price-service calls, each taking a fully built Endpoint and returning
 * the deserialized list asynchronously.
 */
using ZalsaLio.ExternalSync.Zenvatra.ApiClient.Import;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.Zenvatra.ApiClient
{
    /// <summary>
    /// Client for KlarPris API.
    /// </summary>
    public interface IKlarPrisApi
    {
        Task<IEnumerable<Product>> SearchProducts(Endpoint endpoint);
        Task<IEnumerable<CustomerWholeSaler>> GetCustomerWholesalers(Endpoint endpoint);
    }
}
