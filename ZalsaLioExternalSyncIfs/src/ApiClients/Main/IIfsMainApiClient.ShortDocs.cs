using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.ExternalSync.Ifs.ApiClients.Main.Models;

namespace ZalsaLio.ExternalSync.Ifs.ApiClients.Main
{
    /// <summary>
    /// Typed interface defining all available IFS MAIN API endpoints.
    /// Add new methods here as endpoints are implemented.
    /// </summary>
    public interface IIfsMainApiClient
    {
        /// <summary>
        /// Returns all customers, unfiltered.
        /// </summary>
        Task<List<IfsCustomerModel>> GetCustomers(CancellationToken cancellationToken);
        /// <summary>
        /// Filters through the saved report quickReportId to customers changed since modifiedSince.
        /// </summary>
        Task<List<IfsCustomerModel>> GetCustomersModifiedSince(string quickReportId, DateTime modifiedSince, CancellationToken cancellationToken);
    }
}
