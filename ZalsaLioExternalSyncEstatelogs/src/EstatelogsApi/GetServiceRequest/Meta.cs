/*
 * Listing metadata whose Pages value decides when the repository's paging loop stops.
 */
using System;

namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.GetServiceRequest
{
    public class Meta
    {
        public int Pages { get; set; }
        public DateTime Generated { get; set; }
    }
}
