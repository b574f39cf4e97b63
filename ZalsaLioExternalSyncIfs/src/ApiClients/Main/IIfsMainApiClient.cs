using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.ExternalSync.Ifs.ApiClients.Main.Models;

namespace ZalsaLio.ExternalSync.Ifs.ApiClients.Main
{
    /// <summary>
    /// Both methods read every result page. An empty list means nothing matched, and the rows have
    /// the same selected fields in either mode.
    /// </summary>
    public interface IIfsMainApiClient
    {
        /// <summary>
        /// The full customer list, used by resync imports
        ///     GET &lt;main&gt;/CustomerHandling.svc/CustomerInfoSet?$select=CustomerId,Name,AssociationNo,Country,CustomerCategory
        /// </summary>
        Task<List<IfsCustomerModel>> GetCustomers(CancellationToken cancellationToken);

        /// <summary>
        /// Customers modified since a time, used by delta imports. The quick report is filtered on its last
        /// modified time column C2_LAST_MODIFIED_TIME_ and the full customer views of the returned customer ids
        /// are read in a second step
        /// </summary>
        Task<List<IfsCustomerModel>> GetCustomersModifiedSince(string quickReportId, DateTime modifiedSince, CancellationToken cancellationToken);
    }
}
