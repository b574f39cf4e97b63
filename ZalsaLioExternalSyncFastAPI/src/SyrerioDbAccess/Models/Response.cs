/*
 * Envelope of a SyrerioDbAccess reply: a status message plus data rows.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.FastAPI.SyrerioDbAccess.Models
{
    public class Response<T>
    {
        public Message message { get; set; }
        public List<T> data { get; set; }
    }
}
