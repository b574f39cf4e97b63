/*
 * Short service request summary inside a status update response: identifier, reference and
 * description.
 */
namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus
{
    public class ServiceRequest
    {
        public string? Uuid { get; set; }
        public string? Reference { get; set; }
        public string? Description { get; set; }
    }
}
