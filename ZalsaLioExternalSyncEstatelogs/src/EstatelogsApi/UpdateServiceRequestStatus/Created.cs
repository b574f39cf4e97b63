/*
 * Holds the creation time and user in a status update response.
 */
using System;

namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus
{
    public class Created
    {
        public DateTime Datetime { get; set; }
        public User? User { get; set; }
    }
}
