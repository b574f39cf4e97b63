/*
 * Body of a delta entry's @removed marker, holding its reason text.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models
{
    public class _RemovedModel
    {
        public string Reason { get; set; }
    }
}
