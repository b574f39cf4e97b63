/*
 * Holds the status record returned after an update, with its message, minutes and materials, the
 * service request it belongs to and creation details.
 */
namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus
{
    public class Data
    {
        public string? Uuid { get; set; }
        public string Status { get; set; }
        public object? Message { get; set; }
        public object? MaterialsUsed { get; set; }
        public int? MinutesTaken { get; set; }
        public ServiceRequest? ServiceRequest { get; set; }
        public Created? Created { get; set; }
    }
}
