/*
 * One page of the service request listing: its items, page count metadata and links.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.GetServiceRequest
{
    public class ServiceRequestDtoResult
    {
        public List<ServiceRequest> Data { get; set; }
        public Meta Meta { get; set; }
        public Links Links { get; set; }
    }
}
