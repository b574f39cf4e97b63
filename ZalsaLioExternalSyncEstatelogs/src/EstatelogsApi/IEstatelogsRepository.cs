/*
 * Contract for reading service requests and sending status updates; the repository implements the
 * read as a lazily paged listing.
 */
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi
{
    public interface IEstatelogsRepository
    {
        IEnumerable<GetServiceRequest.ServiceRequest> GetServiceRequests(DateTime? fetchFrom);
        void UpdateServiceRequestStatus(IUpdateServiceRequestStatusDto statusDto);
    }
}
