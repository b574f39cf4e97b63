/*
 * Envelope of a status update response, whose Data may be absent.
 */
namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus
{
    public class UpdateServiceRequestStatusDtoResult
    {
        public Data? Data { get; set; }
    }
}
