/*
 * Holds the identifier and name of a user in a status update response.
 */
namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus
{
    public class User
    {
        public string? Uuid { get; set; }
        public string? Name { get; set; }
    }
}
