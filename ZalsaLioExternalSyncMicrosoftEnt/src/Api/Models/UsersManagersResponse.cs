/*
 * One user id paired with its manager id, null when there is none.
 */
namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models
{
    public class UsersManagersResponse
    {
        public string UserId { get; set; }
        public string ManagerId { get; set; }
    }
}
