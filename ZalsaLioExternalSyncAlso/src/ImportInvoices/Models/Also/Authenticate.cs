/*
 * Holds a username and password pair, both set through the constructor.
 */
namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also
{
    public class Authenticate
    {
        public string username { get; set; }
        public string password { get; set; }

        public Authenticate(string username, string password)
        {
            this.username = username;
            this.password = password;
        }
    }
}
