/*
 * Generic wrapper for a JSON object holding a Value list, with no paging links.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models
{
    public class SelectModel<T>
    {
        public List<T> Value { get; set; }
    }
}
