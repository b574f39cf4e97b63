/*
 * Authentication reply: a status string, a bearer token and the signed-in user's details.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
    public class AuthenticatedUser
    {

        public string Status { get; set; }
        public string Token { get; set; }
        public User User { get; set; }


    }
}
