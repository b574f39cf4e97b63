/*
 * Envelope that PutWithoutResponse serializes as the PUT body under data.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request
{
    public class UpdateDetailsOnUserRequest
    {
        public UpdateDetailsOnUserDataRequest data { get; set; }
    }
}
