/*
 * Declares the KlarPris call the wholesaler import depends on: fetching a customer's wholesalers
 * for a given endpoint.
 */
using ZalsaLio.ExternalSync.KlarPris.ApiClient.Import;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.KlarPris.ApiClient
{
    public interface IKlarPrisApi
    {
        Task<IEnumerable<CustomerWholeSaler>> GetCustomerWholesalers(Endpoint endpoint);
    }
}
